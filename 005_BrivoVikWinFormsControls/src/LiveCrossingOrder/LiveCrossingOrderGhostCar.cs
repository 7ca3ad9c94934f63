/*
 * A ghost car in the live crossing order: a car with empty strings passed to the base constructor,
 * with ClassPosition set to 1 and optional gaps to the cars behind and ahead. The gaps stay at
 * double.MaxValue unless the four-argument constructor is used. Its number is drawn through the
 * shared string-writing helper in the car's colour.
 */
using System.Drawing;
using BrivoVik.WinFormsControls.StringDrawing;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System.Windows.Forms;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.LiveCrossingOrder
{
    public class LiveCrossingOrderGhostCar : LiveCrossingOrderCar
    {
        public bool IsDeployed { get; set; }
        public double GapToCarBehind { get; set; } = double.MaxValue;
        public double GapToCarAhead { get; set; } = double.MaxValue;

        public LiveCrossingOrderGhostCar(string aCarID, Color aCarColour) : base(aCarID, aCarColour,"","") 
        {
            ClassPosition = 1;
            // Adds one delta string cache for this car, as the other constructor also does.
            CarDeltasStringDrawerCaches.Add(new StringDrawerCache());
        }
        public LiveCrossingOrderGhostCar(string aCarID, Color aCarColour, double gapToCarBehind, double gapToCarAhead) : base(aCarID, aCarColour, "", "")
        {
            ClassPosition = 1;

            GapToCarBehind = gapToCarBehind;
            GapToCarAhead = gapToCarAhead;

            CarDeltasStringDrawerCaches.Add(new StringDrawerCache());
        }
        public override void DrawCarNumber(Graphics g, float heightPerCar, bool anIsBlackBackground, float aYOffset, int anXCoord, bool anIsReferenceCar, bool carsInBold)
        {
            var drawColour = CarColor;
            var carFontStyle = carsInBold ? FontStyle.Bold : FontStyle.Regular;

            // Both constructors set ClassPosition to 1, so unless it is changed later this branch
            // applies and the number is drawn bold italic whatever carsInBold says.
            if(ClassPosition == 1)
            {
                carFontStyle = FontStyle.Bold | FontStyle.Italic;
            }

            // Writes the cached string left-aligned at anXCoord and aYOffset, in CarColor and
            // scaled to heightPerCar.
            StringWritingFunctions.WriteStringToStint(1000, StringDrawerCache, heightPerCar,
                        g, anXCoord, aYOffset, drawColour, 1000, HorizontalAlignment.Left, carFontStyle);
        }
    }
}
