/*
 * Holds the live state of one car in a crossing-order display and paints that car's row onto a
 * WinForms Graphics surface. Callers update the public properties, such as the last sector
 * crossed, the class position, the driver, the energy and the attack-mode start, and fill the
 * string caches. They then call the Draw* or Paint* methods with layout figures they compute
 * themselves. Every sector strip is drawn at sectorIndicationInitialOffset + i * (rectWidth +
 * rectSpacing). Text drawing goes through StringWritingFunctions.WriteStringToStint with a cached
 * string. The pit-stop time-loss methods only compute and store two values for other code to read.
 */
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core.Definitions;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.StringDrawing;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.LiveCrossingOrder {
	/// <summary>
	/// A row-level car model: it inherits identity and colour from BaseUICar and adds crossing,
	/// position, driver and rendering state, so one instance serves for both sorting and painting.
	/// </summary>
	public class LiveCrossingOrderCar : BaseUICar, IFilterableItem, IIdentifiableDataContainer, IOnTrackOrderedCar {
		/// <summary>
		/// Zero-based index of the last sector crossed. The drawing methods treat int.MaxValue as
		/// "no sector yet", and all strips are then dark. The default 0 lights the first strip.
		/// </summary>
		public int LastSectorIndexCrossing { get; set; } = 0;
		public double LastSectorTimeCrossing { get; set; }
		/// <summary>
		/// Exposed as text through SecondarySortID.
		/// </summary>
		public int CrossingOrder { get; set; } = 1;
		public int OverallPosition { get; set; } = 0;
		/// <summary>
		/// A value of 1 switches every text drawn by this class to bold italic, overriding
		/// carsInBold. The Paint* methods also use it to choose a square symbol instead of a
		/// circle.
		/// </summary>
		public int ClassPosition { get; set; } = 0;

		/// <summary>
		/// DrawCarSymbol draws a square when this is 0 and a smaller circle for any other value.
		/// </summary>
		public int LapsDownClass {
			get;
			set;
		} = 0;
		public Core.Definitions.Enums.eCarStatus carStatus { get; set; } = Core.Definitions.Enums.eCarStatus.unknown;

		/// <summary>
		/// Starts at double.MaxValue, not 0, so an unset value can be told apart from a real
		/// session time.
		/// </summary>
		public double SessionTimeOfPitIn { get; set; } = double.MaxValue;
		public bool IsInPits { get; set; } = false;

		public StringDrawerCache AttackModeTimerStringDrawerCache { get; set; } = new StringDrawerCache();
		/// <summary>
		/// A null value makes DrawAttackMode return without painting. A non-null value only enables
		/// the box, and the displayed text comes from AttackModeTimerStringDrawerCache.
		/// </summary>
		public double? SessionStartTimeOfAttackMode { get; set; } = null;

		public StringDrawerCache EnergyRemainingStringDrawerCache { get; set; } = new StringDrawerCache();
		/// <summary>
		/// A null value makes DrawEnergyRemaining skip the car. Otherwise it is read as a
		/// percentage and clamped to 0–100 for the colour.
		/// </summary>
		public double? EnergyRemaining { get; set; } = null;
		public Dictionary<string, double> GapsToCarsAhead { get; set; } = new Dictionary<string, double>();
		public Dictionary<string, double> GapsToCarsBehind { get; set; } = new Dictionary<string, double>();

		StringDrawerCache myStringDrawerCache = new StringDrawerCache();
		/// <summary>
		/// Starts empty. DrawInterval indexes into it directly, so entries must be added through
		/// CarDeltasStringDrawerCaches before any interval is drawn.
		/// </summary>
		readonly List<StringDrawerCache> myCarDeltasStringDrawerCaches = new List<StringDrawerCache>();


		public List<LiveCrossingOrderDriver> Drivers { get; set; } = new List<LiveCrossingOrderDriver>();
		/// <summary>
		/// Matched against LiveCrossingOrderDriver.DriverID by the two Upate* methods. If no driver
		/// has this ID, the name cache is cleared.
		/// </summary>
		public string CurrentDriverID { get; set; } = "";
		public string CurrentDriverCategorisation { get; set; } = "";
		StringDrawerCache myDriverNameStringCache = new StringDrawerCache();
		StringDrawerCache myDriverCategorisationStringDrawerCache = new StringDrawerCache();

		public int StintLapNumber { get; set; } = 1;
		public StringDrawerCache StintLapNumberCache { get; set; } = new StringDrawerCache();
		public StringDrawerCache PitStopStringCache { get; set; } = new StringDrawerCache();

		public double TimeLossForPitStopFuel { get; set; }
		public double TimeLossForPitStopFuelAndTyres { get; set; }

		/// <summary>
		/// Both default to double.MaxValue to mark "not yet known".
		/// </summary>
		public double AverageLapTime { get; set; } = double.MaxValue;
		public double EnergyRefillTime { get; set; } = double.MaxValue;


		#region Constructors
		/// <summary>
		/// The car ID is passed to the base for two parameters and is also seeded into the main
		/// string cache. The car number drawn by DrawCarNumber and the Paint* methods is therefore
		/// the ID.
		/// </summary>
		public LiveCrossingOrderCar( string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID )
			: base( aCarID, aCarID, aCarColour, aCategoryID, aTyreManufacturerID ) {
			myStringDrawerCache.StringValue = aCarID;
		}
		#endregion

		#region Properties
		public StringDrawerCache StringDrawerCache => myStringDrawerCache;
		public StringDrawerCache DriverCategorisationStringDrawerCache => myDriverCategorisationStringDrawerCache;
		public StringDrawerCache DriverNameStringDrawerCache => myDriverNameStringCache;
		public List<StringDrawerCache> CarDeltasStringDrawerCaches => myCarDeltasStringDrawerCaches;
		#endregion

		public override String ToString() {
			// Gives "ID; sectorIndex; time", for example "7; 2; 123.4", which is handy in debugger
			// views and logs.
			return CarID + "; " + LastSectorIndexCrossing.ToString() + "; " + LastSectorTimeCrossing.ToString();
		}

		/// <summary>
		/// Draws one strip per sector. Sectors up to LastSectorIndexCrossing are lit and the rest
		/// are shown as pending. Under a yellow track status both colours come from the configured
		/// track-status colour.
		/// </summary>
		public void DrawSectors( Graphics g, float heightPerCar, float rectHeight, float rectWidth, float rectSpacing, float rectOffset, int sectorIndicationInitialOffset, float aYOffset, int aNumberOfSectors, Core.Definitions.Enums.eTrackStatus aTrackStatus ) {
			Color greenOrYellow = Color.Lime;
			Color yetToBeCaptured = Color.DarkGreen;

			if ( aTrackStatus.IsTrackStatusYellow() ) {
				Color c = WinFormsControlsUserOptions.GetTrackStatusColour( aTrackStatus );

				// An unset or fully transparent configured colour would make the strips invisible,
				// so plain yellow is used instead.
				if ( c == Color.Transparent || c.A == 0 ) {
					c = Color.Yellow;
				}

				greenOrYellow = c;
				// Pending sectors use half of each channel: yellow (255,255,0) becomes
				// (127,127,0), because integer division truncates 127.5.
				yetToBeCaptured = Color.FromArgb( c.R / 2, c.G / 2, c.B / 2 );

			}

			int lastSectorIndex = LastSectorIndexCrossing;
			// With the int.MaxValue sentinel the lit loop would never end usefully, so that case
			// takes the all-dark branch. That branch uses DarkGreen even under yellow.
			if ( lastSectorIndex != int.MaxValue ) {
				using ( SolidBrush brush = new SolidBrush( greenOrYellow ) ) {
					for ( int i = 0; i <= lastSectorIndex; i++ ) {
						// Example: offset 10, width 8, spacing 2 and i = 3 give x = 10 + 3 * 10 =
						// 40.
						g.FillRectangle( brush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), aYOffset + rectOffset, rectWidth, rectHeight );
					}
				}

				using ( SolidBrush brush = new SolidBrush( yetToBeCaptured ) ) {
					// When the last crossed index is at or beyond aNumberOfSectors - 1, this loop
					// does not run and every drawn strip is lit.
					for ( int i = lastSectorIndex + 1; i <= aNumberOfSectors - 1; i++ ) {
						g.FillRectangle( brush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), aYOffset + rectOffset, rectWidth, rectHeight );
					}
				}
			} else {
				using ( SolidBrush brush = new SolidBrush( Color.DarkGreen ) ) {
					for ( int i = 0; i <= aNumberOfSectors - 1; i++ ) {
						g.FillRectangle( brush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), aYOffset + rectOffset, rectWidth, rectHeight );
					}
				}
			}
		}

		/// <summary>
		/// Fills a full-row-height band in the car's own colour, starting (heightPerCar -
		/// rectHeight) / 2 to the right of anXCoord. For example, 20 and 16 shift it 2 pixels.
		/// </summary>
		public virtual void DrawHighlightRectangle( Graphics g, float heightPerCar, float rectHeight, float aYOffset, int anXCoord, int aRectWidth ) {
			using ( SolidBrush brush = new SolidBrush( CarColor ) ) {
				int myCarSymbolSize = (int)rectHeight;

				int x = (int)( ( heightPerCar - myCarSymbolSize ) / 2 );
				g.FillRectangle( brush, new Rectangle( new Point( anXCoord + x, (int)aYOffset ), new Size( aRectWidth, (int)heightPerCar ) ) );
			}
		}


		/// <summary>
		/// The reference car's symbol uses the readable text colour for its own car colour. Other
		/// cars use their category colour from the car manager.
		/// </summary>
		public void DrawCarSymbol( Graphics g, float heightPerCar, float rectHeight, float aYOffset, int anXCoord, UICarManager<LiveCrossingOrderCar> aUICarManager, bool anIsReferenceCar ) {
			Color myCategoryColour;
			if ( anIsReferenceCar ) {
				myCategoryColour = CarColor.GetTextColor();
			} else {
				myCategoryColour = aUICarManager.GetCategoryColourForCar( CarID );
			}

			// Color.Empty from the manager means the car has no category colour, so no symbol is
			// drawn.
			if ( myCategoryColour != Color.Empty ) {
				using ( SolidBrush brush = new SolidBrush( myCategoryColour ) ) {
					if ( LapsDownClass == 0 ) {
						int myCarSymbolSize = (int)( rectHeight * 0.75 );

						// Centres the symbol in a square row cell. Example: heightPerCar 20 and
						// rectHeight 16 give size 12 and offset 4 on both axes.
						int x = (int)( ( heightPerCar - myCarSymbolSize ) / 2 );
						g.FillRectangle( brush, new Rectangle( new Point( anXCoord + x, (int)( aYOffset + x ) ), new Size( myCarSymbolSize, myCarSymbolSize ) ) );
					} else {
						int myCarSymbolSize = (int)( rectHeight * 0.50 );

						int x = (int)( ( heightPerCar - myCarSymbolSize ) / 2 );
						g.FillEllipse( brush, new Rectangle( new Point( anXCoord + x, (int)( aYOffset + x ) ), new Size( myCarSymbolSize, myCarSymbolSize ) ) );
					}
				}
			}
		}


		/// <summary>
		/// The text is white on black backgrounds and black otherwise. The reference car instead
		/// gets the text colour that contrasts with its own car colour.
		/// </summary>
		public virtual void DrawCarNumber( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, bool anIsReferenceCar, bool carsInBold ) {
			Color textColour = ( anIsBlackBackground ) ? Color.White : Color.Black;
			if ( anIsReferenceCar ) {
				textColour = CarColor.GetTextColor();
			}


			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			// The width of 1000 gives the string effectively unlimited room, so the number is
			// left-aligned at anXCoord without clipping.
			StringWritingFunctions.WriteStringToStint( 1000, StringDrawerCache, heightPerCar, g, anXCoord, aYOffset,
				textColour, 1000, HorizontalAlignment.Left, fontStyle );
		}

		/// <summary>
		/// Convenience overload that always draws in the regular weight unless ClassPosition is 1.
		/// </summary>
		public virtual void DrawCarNumber( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, bool anIsReferenceCar ) {
			DrawCarNumber( g, heightPerCar, anIsBlackBackground, aYOffset, anXCoord, anIsReferenceCar, false );
		}

		/// <summary>
		/// Draws only for cars whose status is running_pit_out. The indicator is a yellow square
		/// the size of the row height, with a black ring inside it.
		/// </summary>
		public virtual void DrawOutLapIndicator( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord ) {
			if ( carStatus != Core.Definitions.Enums.eCarStatus.running_pit_out ) {
				return;
			}

			float boxsize = heightPerCar;
			RectangleF rect = new RectangleF( anXCoord, aYOffset, boxsize, boxsize );
			using ( SolidBrush outlapBrush = new SolidBrush( Color.Yellow ) ) {
				// Border
				if ( !anIsBlackBackground ) {
					// On light backgrounds a black border 5% of the box size outlines the yellow
					// square. On black backgrounds no border is drawn.
					using ( Pen pen = new Pen( Color.Black, boxsize * 0.05f ) ) {
						g.DrawRectangle( pen, rect.X, rect.Y, rect.Width, rect.Height );
					}
				}

				g.FillRectangle( outlapBrush, rect );
			}
			// Center dot
			float blackDotRadius = boxsize * 0.5f;
			// The ring's bounding square is half the box and is centred by (box - size) / 2.
			// Example: a box of 20 gives a 10-pixel ring offset by 5, stroked 3 pixels wide.
			float blackDotOffset = ( boxsize - blackDotRadius ) / 2f;

			using ( Pen pen = new Pen( Color.Black, heightPerCar * 0.15f ) ) {
				g.DrawEllipse( pen, anXCoord + blackDotOffset, aYOffset + blackDotOffset, blackDotRadius, blackDotRadius );
			}
		}

		/// <summary>
		/// Unlike the other text methods, the string cache to draw is passed in by the caller
		/// instead of being taken from this car's own caches.
		/// </summary>
		public virtual void DrawDriverName( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, bool anIsReferenceCar, StringDrawerCache aCache, bool carsInBold ) {
			Color textColour = ( anIsBlackBackground ) ? Color.White : Color.Black;
			if ( anIsReferenceCar ) {
				textColour = CarColor.GetTextColor();
			}

			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			StringWritingFunctions.WriteStringToStint( 1000, aCache, heightPerCar, g, anXCoord, aYOffset,
						textColour, 1000, HorizontalAlignment.Left, fontStyle );

		}

		public virtual void DrawDriverCategorisation( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, bool anIsReferenceCar, bool carsInBold ) {
			Color textColour = ( anIsBlackBackground ) ? Color.White : Color.Black;
			if ( anIsReferenceCar ) {
				textColour = CarColor.GetTextColor();
			}


			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			// Draws the single letter placed in the cache by UpateDriverCategorisationStringCache.
			StringWritingFunctions.WriteStringToStint( 1000, DriverCategorisationStringDrawerCache, heightPerCar, g, anXCoord, aYOffset,
							textColour, 1000, HorizontalAlignment.Left, fontStyle );

		}

		/// <summary>
		/// Right-aligns the delta text at index anIndex within aWidthAvailable. This lets columns
		/// of intervals line up on their right edge.
		/// </summary>
		public virtual void DrawInterval( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, bool anIsReferenceCar, int anIndex, float aWidthAvailable, bool carsInBold ) {
			Color textColour = ( anIsBlackBackground ) ? Color.White : Color.Black;
			if ( anIsReferenceCar ) {
				textColour = CarColor.GetTextColor();
			}

			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			// An index outside the cache list throws ArgumentOutOfRangeException, so the caller
			// must keep the list and the column indices in step.
			StringWritingFunctions.WriteStringToStint( aWidthAvailable, myCarDeltasStringDrawerCaches[ anIndex ], heightPerCar, g, anXCoord, aYOffset, textColour, 1000, HorizontalAlignment.Right, fontStyle );
		}

		/// <summary>
		/// Paints a red box with white right-aligned timer text. Nothing is drawn while
		/// SessionStartTimeOfAttackMode is null.
		/// </summary>
		public virtual void DrawAttackMode( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, int width, bool carsInBold ) {
			if ( SessionStartTimeOfAttackMode == null ) {
				return;
			}

			Color textColour = Color.White;
			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			using ( SolidBrush fillBrush = new SolidBrush( Color.Red ) ) {

				// The box is 2 pixels wider than width, and the text starts 1 pixel left of
				// anXCoord, which keeps the right-aligned text inside the filled area.
				g.FillRectangle( fillBrush, new RectangleF( anXCoord, aYOffset, width + 2, heightPerCar ) );
			}

			StringWritingFunctions.WriteStringToStint( width, AttackModeTimerStringDrawerCache, heightPerCar, g, (float)anXCoord - 1, aYOffset,
				 Color.White, 1000, HorizontalAlignment.Right, fontStyle );

		}

		/// <summary>
		/// Paints a box whose colour runs from red at 0% to green at 100%, and overlays the cached
		/// energy text in white.
		/// </summary>
		public virtual void DrawEnergyRemaining( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, int width, bool carsInBold ) {
			if ( EnergyRemaining == null ) {
				return;
			}

			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;
			
			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			// Example: 75 gives a fraction of 0.75, so red = round(0.25 * 255) = 64 and green =
			// round(0.75 * 180) = 135. Values outside 0–100 are clamped before this step.
			double energyFraction = Math.Min( 1d, Math.Max( 0d, EnergyRemaining.Value / 100d ) );
			int red = (int)Math.Round( ( 1d - energyFraction ) * 255d );
			int green = (int)Math.Round( energyFraction * 180d );

			using ( SolidBrush fillBrush = new SolidBrush( Color.FromArgb( red, green, 0 ) ) ) {
				g.FillRectangle( fillBrush, new RectangleF( anXCoord, aYOffset, width + 2, heightPerCar ) );
			}

			StringWritingFunctions.WriteStringToStint( width, EnergyRemainingStringDrawerCache, heightPerCar, g, (float)anXCoord - 1, aYOffset,
				 Color.White, 1000, HorizontalAlignment.Right, fontStyle );

		}

		/// <summary>
		/// An empty hook. Derived row types can override it to draw extra per-car values.
		/// </summary>
		public virtual void DrawAdditionalOnTrackParameters( Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord ) {

		}

		/// <summary>
		/// Draws a complete row in one call: the car number after the sector strips, the lit and
		/// pending strips, and a category symbol. Row n sits at heightPerCar * n + 2.
		/// </summary>
		public virtual void PaintAsNormalCar( Graphics g, float heightPerCar, 
				int counter, UICarManager<LiveCrossingOrderCar> aUICarManager, ref int maxX, 
				int myNumberOfSectors, float rectHeight, float rectWidth, float rectSpacing, float rectOffset, int sectorIndicationInitialOffset, 
				Color theForeColour, int canvasWidth,
				bool carsInBold) {
			Color myCategoryColour = aUICarManager.GetCategoryColourForCar( CarID );

			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			// The number starts past all strips, plus 2, plus one row height left free for the
			// symbol. Example: offset 10, 4 sectors, width 8, spacing 2 and height 20 give x = 10
			// + 40 + 2 + 20 = 72.
			Rectangle bounds = StringWritingFunctions.WriteStringToStint( canvasWidth, StringDrawerCache, heightPerCar, g, sectorIndicationInitialOffset + ( rectWidth + rectSpacing ) * myNumberOfSectors + 2 + heightPerCar, heightPerCar * counter + 2,
				 theForeColour, 1000, HorizontalAlignment.Left, fontStyle );

			// maxX accumulates the rightmost text edge across all painted rows. PaintAsFocusCar
			// relies on this value to size its highlight.
			maxX = Math.Max( maxX, bounds.X + bounds.Width );

			// Mapping the sentinel to -1 makes the lit loop draw nothing and the pending loop draw
			// every strip.
			int lastSectorIndex = LastSectorIndexCrossing == int.MaxValue ? -1 : LastSectorIndexCrossing;
			using ( SolidBrush greenBrush = new SolidBrush( Color.Lime ) ) {
				for ( int i = 0; i <= lastSectorIndex; i++ ) {
					g.FillRectangle( greenBrush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), Convert.ToSingle( heightPerCar * counter ) + rectOffset + 2f, rectWidth, rectHeight );
				}
			}
			using ( SolidBrush darkGreenBrush = new SolidBrush( Color.DarkGreen ) ) {
				for ( int i = lastSectorIndex + 1; i <= myNumberOfSectors - 1; i++ ) {
					g.FillRectangle( darkGreenBrush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), Convert.ToSingle( heightPerCar * counter ) + rectOffset + 2f, rectWidth, rectHeight );
				}
			}

			if ( myCategoryColour != Color.Empty ) {
				int x = (int)( sectorIndicationInitialOffset + ( rectWidth + rectSpacing ) * myNumberOfSectors + 2 );

				using ( SolidBrush brush = new SolidBrush( myCategoryColour ) ) {
					// This symbol choice depends on ClassPosition, while DrawCarSymbol chooses by
					// LapsDownClass.
					if ( ClassPosition == 1 ) {
						int myCarTypeSize = (int)( rectHeight * 0.75 );

						int z = (int)( ( heightPerCar - myCarTypeSize ) / 2 );
						g.FillRectangle( brush, new Rectangle( new Point( x + z, (int)( heightPerCar * counter + z + 2 ) ), new Size( myCarTypeSize, myCarTypeSize ) ) );
					} else {
						int myCarTypeSize = (int)( rectHeight * 0.50 );

						int z = (int)( ( heightPerCar - myCarTypeSize ) / 2 );
						g.FillEllipse( brush, new Rectangle( new Point( x + z, (int)( heightPerCar * counter + z + 2 ) ), new Size( myCarTypeSize, myCarTypeSize ) ) );
					}
				}

			}
		}

		/// <summary>
		/// Draws a row highlighted in the car's colour from the manager, with all text and the
		/// symbol in the contrasting text colour. The row is placed at aYOffset instead of being
		/// derived from counter.
		/// </summary>
		public virtual void PaintAsFocusCar( Graphics g, float heightPerCar, int counter, UICarManager<LiveCrossingOrderCar> aUICarManager,
				ref int maxX, int myNumberOfSectors, float rectHeight, float rectWidth, float rectSpacing, float rectOffset, int sectorIndicationInitialOffset, 
				Color theForeColour, int canvasWidth,
				double aYOffset, int spacingAfterCarNumber,
				bool carsInBold ) {
			Color focusColour = aUICarManager.GetColourForCar( CarID );
			Color textColour = focusColour.GetTextColor();

			FontStyle fontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

			if ( ClassPosition == 1 ) {
				fontStyle = FontStyle.Bold | FontStyle.Italic;
			}

			double yOffsetCorrection = aYOffset;

			// This first write is needed for its bounds. They update maxX, which sets the width of
			// the highlight fill that follows.
			Rectangle bounds = StringWritingFunctions.WriteStringToStint( canvasWidth, StringDrawerCache, heightPerCar, g, sectorIndicationInitialOffset + ( rectWidth + rectSpacing ) * myNumberOfSectors + 2 + heightPerCar, (float)yOffsetCorrection,
				 textColour, 1000, HorizontalAlignment.Left, fontStyle );
			maxX = Math.Max( maxX, bounds.X + bounds.Width );

			int x = (int)( sectorIndicationInitialOffset + ( rectWidth + rectSpacing ) * myNumberOfSectors + 2 );

			using ( SolidBrush focusBrush = new SolidBrush( focusColour ) ) {
				int dim = (int)rectHeight;
				int y = (int)( ( heightPerCar - dim ) / 2 );

				// The fill runs from the symbol cell to maxX plus spacingAfterCarNumber, so it
				// reaches past the widest number in the list and not just this car's own.
				g.FillRectangle( focusBrush, new Rectangle( new Point( x + y, (int)yOffsetCorrection ), new Size( (int)( dim + maxX - ( sectorIndicationInitialOffset + ( rectWidth + rectSpacing ) * myNumberOfSectors + 2 + heightPerCar ) + spacingAfterCarNumber ), (int)heightPerCar ) ) );
			}

			// The fill covered the first text, so the number is drawn again on top.
			StringWritingFunctions.WriteStringToStint( canvasWidth, StringDrawerCache, heightPerCar, g, sectorIndicationInitialOffset + ( rectWidth + rectSpacing ) * myNumberOfSectors + 2 + heightPerCar, (float)yOffsetCorrection,
				 textColour, 1000, HorizontalAlignment.Left, fontStyle );

			int lastSectorIndex = LastSectorIndexCrossing == int.MaxValue ? -1 : LastSectorIndexCrossing;

			using ( SolidBrush greenBrush = new SolidBrush( Color.Lime ) ) {
				for ( int i = 0; i <= lastSectorIndex; i++ ) {
					g.FillRectangle( greenBrush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), Convert.ToSingle( yOffsetCorrection ) + rectOffset, rectWidth, rectHeight );
				}
			}

			using ( SolidBrush darkGreenBrush = new SolidBrush( Color.DarkGreen ) ) {
				for ( int i = lastSectorIndex + 1; i <= myNumberOfSectors - 1; i++ ) {
					g.FillRectangle( darkGreenBrush, Convert.ToSingle( sectorIndicationInitialOffset + i * ( rectWidth + rectSpacing ) ), Convert.ToSingle( yOffsetCorrection ) + rectOffset, rectWidth, rectHeight );
				}
			}

			// The symbol uses the text colour rather than the category colour, so it stays visible
			// on the highlight.
			using ( SolidBrush brush = new SolidBrush( textColour ) ) {
				if ( ClassPosition == 1 ) {
					int myCarSymbolSize = (int)( rectHeight * 0.75 );

					int z = (int)( ( heightPerCar - myCarSymbolSize ) / 2 );
					g.FillRectangle( brush, new Rectangle( new Point( x + z, (int)( yOffsetCorrection + z ) ), new Size( myCarSymbolSize, myCarSymbolSize ) ) );
				} else {
					int myCarSymbolSize = (int)( rectHeight * 0.50 );

					int z = (int)( ( heightPerCar - myCarSymbolSize ) / 2 );
					g.FillEllipse( brush, new Rectangle( new Point( x + z, (int)( yOffsetCorrection + z ) ), new Size( myCarSymbolSize, myCarSymbolSize ) ) );
				}
			}
		}

		/// <summary>
		/// Refreshes the name cache from the driver whose ID equals CurrentDriverID. If no driver
		/// matches, the cache gets an empty string.
		/// </summary>
		public void UpateDriverStringCache() {
			LiveCrossingOrderDriver driverObj = Drivers.FirstOrDefault( x => x.DriverID == CurrentDriverID );
			if ( driverObj == null ) {
				myDriverNameStringCache.StringValue = "";
			} else {
				myDriverNameStringCache.StringValue = driverObj.DriverReportName;
			}
		}

		/// <summary>
		/// Stores only the first character of the current driver's categorisation. With no matching
		/// driver, the cache is cleared.
		/// </summary>
		public void UpateDriverCategorisationStringCache() {
			LiveCrossingOrderDriver driverObj = Drivers.FirstOrDefault( x => x.DriverID == CurrentDriverID );
			if ( driverObj == null ) {
				myDriverCategorisationStringDrawerCache.StringValue = "";
			} else {

				// When the categorisation is empty or equals the fixed marker string, the cache is
				// not touched and keeps whatever it held before.
				if ( !( driverObj.DriverCategorisation == "%^&*&^%" || driverObj.DriverCategorisation == "" ) ) {
					myDriverCategorisationStringDrawerCache.StringValue = driverObj.DriverCategorisation[ 0 ].ToString();
				}

			}
		}


		#region Interface IFilterableItem
		/// <summary>
		/// The filtering layer identifies this item by its car ID.
		/// </summary>
		public string ItemID {
			get {
				return CarID;
			}
		}
		#endregion


		#region Interface IIdentifiableDataContainer
		/// <summary>
		/// Returns the crossing order as text for use as a secondary sort key.
		/// </summary>
		public string SecondarySortID {
			get {
				return CrossingOrder.ToString();
			}
		}
		#endregion

		#region Interface IScoreboardDriver
		/// <summary>
		/// The four grade flags below always return false for this type.
		/// </summary>
		public bool IsPlatinumDriver {
			get {
				return false;
			}
		}

		public bool IsGoldDriver {
			get {
				return false;
			}
		}

		public bool IsSilverDriver {
			get {
				return false;
			}
		}

		public bool IsBronzeDriver {
			get {
				return false;
			}
		}
		#endregion

		#region Interface ICrossingCar
		/// <summary>
		/// Plain stored values for the crossing interface; this class does not compute them.
		/// </summary>
		public double SFCrossing1 { get; set; }
		public double SFCrossing2 { get; set; }
		public bool IsStoppedOnTrack { get; set; }
		#endregion

		#region Interface IOnTrackOrderedCar

		public int NumberOfLaps {
			get;
			set;
		} = 0;

		/// <summary>
		/// Stores the two precomputed losses as given. The other overload derives them and then
		/// calls this one.
		/// </summary>
		public void UpdateTimeLossForPitStop( double aTimeLostForFuelOnly, double aTimeLostForFuelAndTyres ) {
			TimeLossForPitStopFuel = aTimeLostForFuelOnly;
			TimeLossForPitStopFuelAndTyres = aTimeLostForFuelAndTyres;
		}

		/// <summary>
		/// Refuel-compensated form: the fuel-only loss is the drive-through loss plus the refuel
		/// time; with tyres the tyre and driver change is added, or, where both can be done at
		/// once, only the longer of refuel and change counts.
		/// </summary>
		public void UpdateTimeLossForPitStop( double aTimeLostForDriveThrough, double aRefuelTime, double aTimeForTyreAndDriverChange, bool aCanRefuelAndChangeTyresInParallel ) {
			// Example: drive-through 20, refuel 30, change 25. In parallel the stationary time is
			// 30, so both losses are 50. In sequence it is 55, giving losses of 50 and 75.
			double stationaryTime = aCanRefuelAndChangeTyresInParallel ? Math.Max( aRefuelTime, aTimeForTyreAndDriverChange ) : aRefuelTime + aTimeForTyreAndDriverChange;
			UpdateTimeLossForPitStop( aTimeLostForDriveThrough + aRefuelTime, aTimeLostForDriveThrough + stationaryTime );
		}

		#endregion
	}
}
