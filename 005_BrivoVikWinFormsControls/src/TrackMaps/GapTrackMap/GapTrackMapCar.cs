/*
 * Holds one car's sector, lap and loop timing for a gap track map and draws the car relative to a
 * reference car. Sector messages store the exit time of the sector just left and set the current
 * sector. Lap messages set laps completed and the average lap time. Loop messages group crossings
 * under the current sector, with running averages of the time from the sector line to each loop.
 * LineWhereACarWillBeCatched lays sector lines, loops and zones out along one lap to name where a
 * catch falls. DrawAheadCar and DrawBehindCar take a screen position from xAhead or xBehind by
 * slot index, then draw a tick, a marker and a label that avoid rectangles already drawn.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System.Linq;
using BrivoVik.Core.Definitions;


namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap;

public class GapTrackMapCar : BaseTrackMapCar
{
    /// <summary>
    /// Index of the sector the car is in now, taken from each sector message's next sector index;
    /// it keys both the crossing-time list and the per-sector loop containers.
    /// </summary>
    private int myCurrentSector;

    /// <summary>
    /// Exit time per sector index. The list grows on demand with double.MaxValue for sectors not
    /// yet crossed, and each entry is overwritten on every later pass.
    /// </summary>
    private readonly List<double> myListOfSectorLineCrossingTimes = [];

    /// <summary>
    /// Set only from lap messages; read by the position checks used when drawing.
    /// </summary>
    private int myCurrentNumberOfLapsCompleted;

    public double GapAheadOfReference { get; set; }

    public double GapBehindReference { get; set; }

    public double EstimatedGapBehindReference { get; set; }

    public double EstimatedGapAheadReference { get; set; }

    /// <summary>
    /// double.MaxValue or a value of zero or less means no time is drawn under the car.
    /// </summary>
    public double TimeToBeCatchedByReference { get; set; }

    /// <summary>
    /// Drawn under the car only when non-empty and the caller asks for the catch location.
    /// </summary>
    public string LineToBeCatchedByReference { get; set; }

    public DateTime TimeOfLastBlueFlagWarning { get; set; }

    public double UpdateTimeOfGapAhead { get; set; }

    public double UpdateTimeOfGapBehind { get; set; }

    public double AverageLapTime { get; set; }

    public double LastStartFinishElapsedTime { get; set; }

    public double ProjectedLapTime { get; set; }

    public int StintNumber { get; set; }

    public bool IsOutLap { get; set; }

    public int CurrentSectorIndex
    {
        get { return myCurrentSector; }
    }

    public int NumberOfLapsCompleted
    {
        get { return myCurrentNumberOfLapsCompleted; }
    }

    public bool IsInPits { get; set; }


    /// <summary>
    /// Screen coordinate along the track axis for each car slot ahead; double.MaxValue leaves that
    /// slot undrawn.
    /// </summary>
    public List<double> xAhead { get; } = [];

    /// <summary>
    /// Same as xAhead for the slots behind; DrawBehindCar indexes it by carIndex.
    /// </summary>
    public List<double> xBehind { get; } = [];

    /// <summary>
    /// Keeps the caller's list itself; each zone is placed relative to a named line in
    /// LineWhereACarWillBeCatched.
    /// </summary>
    private List<GapTrackMapZone> _trackZones = [];

    /// <summary>
    /// Per-sector store of loop crossings keyed by loop name, plus the track status last set for
    /// that sector.
    /// </summary>
    public class SectorLoopsContainer
    {
        /// <summary>
        /// Stays None until set; HandleLoopUIUpdateMessage treats None the same as green.
        /// </summary>
        public BrivoVik.Core.Definitions.Enums.eTrackStatus SectorTrackStatus;
        public Dictionary<string, LoopCrossingItem> LoopCrossingsLookUp { get; set; } = [];

        /// <summary>
        /// Creates and stores an empty item the first time a name is asked for, so callers never
        /// get null and repeated names share one item.
        /// </summary>
        public LoopCrossingItem GetCrossingLoop(string loopName)
        {
            if (LoopCrossingsLookUp.ContainsKey(loopName))
            {
                return LoopCrossingsLookUp[loopName];
            }

            var retItem1 = new LoopCrossingItem();
            LoopCrossingsLookUp[loopName] = retItem1;
            return retItem1;
        }
    }

    private Dictionary<int, SectorLoopsContainer> _sectorLoopsContainer = [];

    /// <summary>
    /// Keeps a rolling window of sector-line-to-loop times and their mean, plus the raw time of the
    /// latest crossing.
    /// </summary>
    public class LoopCrossingItem
    {
        /// <summary>
        /// Negative values are dropped and the average is left unchanged. Otherwise the value is
        /// appended, the oldest one is removed once more than 50 are held, and Average becomes the
        /// mean of what is kept; for example, 10, 12 and 14 give 12.
        /// </summary>
        public void AddItem(double value)
        {
            if (value < 0)
            {
                return;
            }

            _myCrossings.Add(value);
            if (_myCrossings.Count > _listSize)
            {
                _myCrossings.RemoveAt(0);
            }

            if (_myCrossings.Any())
            {
                this.Average = _myCrossings.Average();
            }
            else
            {
                this.Average = double.MaxValue;
            }
        }

        /// <summary>
        /// double.MaxValue marks a loop with no sample yet, and LineWhereACarWillBeCatched leaves
        /// such loops out.
        /// </summary>
        public double Average { get; set; } = double.MaxValue;

        private readonly List<double> _myCrossings = [];

        private int _listSize = 50;

        /// <summary>
        /// Set on every crossing, even when no sample is averaged; double.MaxValue until the first
        /// crossing.
        /// </summary>
        public double LastCrossingTime { get; set; } = double.MaxValue;
    }

    /// <summary>
    /// Delegates to the full constructor with an empty zone list.
    /// </summary>
    public GapTrackMapCar(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID, int numberOfCarsAheadToShow) : this(aCarID, aCarColour, aCategoryID, aTyreManufacturerID, numberOfCarsAheadToShow, [])
    {
    }

    public GapTrackMapCar(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID, int numberOfCarsAheadToShow, List<GapTrackMapZone> trackZones) : base(aCarID, aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
    {
        // Makes numberOfCarsAheadToShow + 1 slots, so carIndex can run from 0 to
        // numberOfCarsAheadToShow. For example, 3 gives four entries in each list, all starting at
        // double.MaxValue so nothing is drawn until positions are set.
        for (int i = 0; i < numberOfCarsAheadToShow + 1; i++)
        {
            xAhead.Add(double.MaxValue);
            xBehind.Add(double.MaxValue);
        }

        _trackZones = trackZones;
    }

    /// <summary>
    /// Records the exit time of the sector just left and moves to the next sector. It copies the
    /// projected lap and stint values, then passes the green or yellow average of the next sector
    /// to UpdateCurrentSectorValues.
    /// </summary>
    public void HandleSectorUIUpdateMessage(SectorUIUpdateMessage aMessage)
    {
        // Pads the list so the index is valid. A first message for sector 2 adds three entries,
        // and the two before it stay at double.MaxValue.
        while (aMessage.SectorIndex >= myListOfSectorLineCrossingTimes.Count)
        {
            myListOfSectorLineCrossingTimes.Add(double.MaxValue);
        }

        myListOfSectorLineCrossingTimes[aMessage.SectorIndex] = aMessage.SectorExitTime;
        myCurrentSector = aMessage.NextSectorIndex;

        ProjectedLapTime = aMessage.ProjectedLapTime;
        NumberOfLapsInCurrentStint = aMessage.StintLapNumber;
        StintNumber = aMessage.StintNumber;

        double nextSectorTime = aMessage.NextSectorAverageGreen;
        // Yellow swaps in the yellow average for the next sector; any other status keeps the green
        // one.
        if (TrackStatusHelpers.IsTrackStatusYellow(aMessage.TrackStatus))
        {
            nextSectorTime = aMessage.NextSectorAverageYellow;
        }
        UpdateCurrentSectorValues(aMessage.SectorExitTime, nextSectorTime, aMessage.NextSectorIndex, (int)aMessage.TrackStatus);

        // Only an existing container takes the message's status; unlike UpdateTrackStatusOnSector,
        // no container is created here.
        if (_sectorLoopsContainer.ContainsKey(myCurrentSector))
        {
            _sectorLoopsContainer[myCurrentSector].SectorTrackStatus = aMessage.TrackStatus;
        }
    }

    /// <summary>
    /// Creates the current sector's container if needed and sets its status; loop crossings in that
    /// sector are averaged only while this status is None or green.
    /// </summary>
    public void UpdateTrackStatusOnSector(BrivoVik.Core.Definitions.Enums.eTrackStatus trackStatus)
    {
        if (!_sectorLoopsContainer.ContainsKey(myCurrentSector))
        {
            _sectorLoopsContainer[myCurrentSector] = new SectorLoopsContainer();
        }

        _sectorLoopsContainer[myCurrentSector].SectorTrackStatus = trackStatus;
    }

    /// <summary>
    /// Returns double.MaxValue if nothing is stored for the current sector. Because the index is
    /// the sector just entered, the stored exit time comes from the previous pass through it.
    /// </summary>
    public double GetTimeForCurrentSector()
    {
        if (myCurrentSector >= myListOfSectorLineCrossingTimes.Count)
        {
            return double.MaxValue;
        }
        return myListOfSectorLineCrossingTimes[myCurrentSector];
    }

    /// <summary>
    /// Returns double.MaxValue for an index past the end of the list.
    /// </summary>
    public double GetTimeForSpecificSector(int aSectorIndex)
    {
        if (aSectorIndex >= myListOfSectorLineCrossingTimes.Count)
        {
            return double.MaxValue;
        }
        return myListOfSectorLineCrossingTimes[aSectorIndex];
    }

    /// <summary>
    /// Laps completed and elapsed time are always taken. The average lap time is replaced only when
    /// the moving average is above zero and below double.MaxValue.
    /// </summary>
    public void HandleLapUIUpdateMessage(LapUIUpdateMessage aLapUIMessage)
    {
        myCurrentNumberOfLapsCompleted = aLapUIMessage.LapNumber;
        LastStartFinishElapsedTime = aLapUIMessage.ElapsedTime;

        if (aLapUIMessage.MovingAverageForCalculation > 0 && aLapUIMessage.MovingAverageForCalculation < double.MaxValue)
        {
            AverageLapTime = aLapUIMessage.MovingAverageForCalculation;
        }
    }

    /// <summary>
    /// Records the crossing under the sector the car is in. While both the crossing and that
    /// sector are green, the time from the sector line to the loop goes into the loop's average;
    /// before the first sector line the value is negative and is ignored.
    /// </summary>
    public void HandleLoopUIUpdateMessage(LoopCrossingUIUpdateMessage aMessage)
    {
        // Crossings are filed under the sector the car is in now, so a loop is grouped correctly
        // only if the sector message for its sector arrived first.
        if (!_sectorLoopsContainer.ContainsKey(myCurrentSector))
        {
            _sectorLoopsContainer[myCurrentSector] = new SectorLoopsContainer();
        }

        var sectorLoops = _sectorLoopsContainer[myCurrentSector];
        var crossing = sectorLoops.GetCrossingLoop(aMessage.LoopNumber);
        crossing.LastCrossingTime = aMessage.LoopCrossingTime;

        // Averages only a green crossing in a sector whose status is None or green, so crossings
        // under other conditions stay out of the loop's position.
        if (TrackStatusHelpers.IsTrackStatusGreen(aMessage.TrackStatus) &&
            (sectorLoops.SectorTrackStatus == BrivoVik.Core.Definitions.Enums.eTrackStatus.None || TrackStatusHelpers.IsTrackStatusGreen(sectorLoops.SectorTrackStatus)))
        {
            // For example, a sector line at 100.0 and a loop crossing at 112.5 add 12.5 to the
            // loop's window.
            crossing.AddItem(myListOfSectorLineCrossingTimes.Count > 0 ? aMessage.LoopCrossingTime - myTimeOfLastSectorCrossing : -1);
        }
    }

    /// <summary>
    /// Name of the last line this car passes before it has driven aTimeToBeCatched seconds more,
    /// counted from its last line crossing plus aDeltaTimeOfUpdate, the time since the gap was
    /// measured. Over one lap from the sector 0 line, sector lines lie at the summed sector
    /// times, loops at their sector start plus their average, and zones at their reference line
    /// plus their delta time. Example: sectors of 30 s and 40 s, a loop 10 s into sector 1 and
    /// the car at the sector 1 line give 40 + 5 + 20 = 65 s for a catch in 20 s measured 5 s ago,
    /// which lies past the loop (40 s). Empty when no catch is expected.
    /// </summary>
    public string LineWhereACarWillBeCatched(double aTimeToBeCatched, List<BrivoVik.Core.ProcessedTrackMapSector> aSectors, BrivoVik.Core.Definitions.Enums.eTrackStatus aTrackStatus, double aDeltaTimeOfUpdate)
    {
        // Returns empty for no expected catch: a time of double.MaxValue, zero or less, or no
        // sectors.
        if (aTimeToBeCatched == double.MaxValue || aTimeToBeCatched <= 0 || aSectors == null || aSectors.Count == 0)
        {
            return string.Empty;
        }

        // Each entry pairs a time into the lap with a line name.
        var lines = new List<Tuple<double, string>>();
        double sectorStart = 0;
        double carPosition = 0;
        for (int sector = 0; sector < aSectors.Count; sector++)
        {
            // Each sector adds its first start-line name, or its own name when it has no start
            // lines.
            lines.Add(Tuple.Create(sectorStart, aSectors[sector].GetStartTimeLines()?.FirstOrDefault() ?? aSectors[sector].Name));

            // The car sits at the start of its current sector by default; a loop it has crossed
            // since that sector line moves it further on.
            if (sector == myCurrentSector)
            {
                carPosition = sectorStart;
            }

            if (_sectorLoopsContainer.TryGetValue(sector, out var sectorLoops))
            {
                double lastCrossingTime = double.MinValue;
                foreach (var loop in sectorLoops.LoopCrossingsLookUp.Where(x => x.Value.Average != double.MaxValue))
                {
                    lines.Add(Tuple.Create(sectorStart + loop.Value.Average, loop.Key));

                    // The car's last crossing in its current sector is where it stands.
                    if (sector == myCurrentSector && loop.Value.LastCrossingTime != double.MaxValue && loop.Value.LastCrossingTime >= myTimeOfLastSectorCrossing && loop.Value.LastCrossingTime > lastCrossingTime)
                    {
                        lastCrossingTime = loop.Value.LastCrossingTime;
                        carPosition = sectorStart + loop.Value.Average;
                    }
                }
            }

            // Each sector's length comes from GetSectorAverageTime for aTrackStatus, so the lap
            // length and every later position depend on the status passed in.
            sectorStart += GetSectorAverageTime(sector, aTrackStatus, aSectors);
        }

        double lapTime = sectorStart;
        // Zones are added after all sectors so their reference can be any sector line or loop.
        // Only the first line with the matching name is used, and a zone whose reference is not
        // found is left out.
        foreach (var zone in _trackZones)
        {
            var referenceLine = lines.FirstOrDefault(x => x.Item2 == zone.ReferenceLine);
            if (referenceLine != null)
            {
                lines.Add(Tuple.Create(referenceLine.Item1 + zone.TimeFromReferenceLine, zone.ZoneName));
            }
        }

        // Whole laps drop out, so a catch several laps away still names a line on the lap.
        double catchPosition = (carPosition + aDeltaTimeOfUpdate + aTimeToBeCatched) % lapTime;
        // Positions are wrapped into the lap even when negative, so -5 on a 100 s lap becomes 95.
        // The line with the largest position not past the catch is chosen, and ties go to the line
        // added last because OrderBy keeps the input order.
        return lines.Select(x => Tuple.Create(((x.Item1 % lapTime) + lapTime) % lapTime, x.Item2))
                    .Where(x => x.Item1 <= catchPosition)
                    .OrderBy(x => x.Item1)
                    .LastOrDefault()?.Item2 ?? string.Empty;
    }

    /// <summary>
    /// Does nothing; this car is drawn through DrawAheadCar and DrawBehindCar.
    /// </summary>
    public override void Draw(Graphics aGraphics, Color aColour, Color borderColour, Color categoryColour, bool aIsBlackBackground, bool anIsHighlighted, bool isGhost, double aTrackMapScaleValue, bool highlightLeaders)
    {
    }

    public void DrawAheadCar(Graphics aGraphics, GapTrackMapCar aRefCar, float aTrackConstantCoordinate, bool anIsHorizontal, Font aFont, Pen aCarPen, Brush aCarBrush, Brush aFontBrush, List<RectangleF> aListOfTextRectangles, int carIndex, bool drawTimeToCatch, bool drawCatchLocation)
    {
        // True when this car is on the same lap as the reference and in the same or a later
        // sector, or one lap up and in an earlier sector. For example, a reference on lap 5 sector
        // 2 and this car on lap 6 sector 1 give true, which draws a square rather than a circle.
        Func<bool> qualifyingResult = () =>
        {
            if ((NumberOfLapsCompleted == aRefCar.NumberOfLapsCompleted && CurrentSectorIndex >= aRefCar.CurrentSectorIndex) ||
                (NumberOfLapsCompleted == aRefCar.NumberOfLapsCompleted + 1 && CurrentSectorIndex < aRefCar.CurrentSectorIndex))
            {
                return true;
            }

            return false;
        };

        // Draws when there is a gap, or with a zero gap while the reference is still in sector 0
        // with no lap completed.
        if (GapAheadOfReference != 0 || ((aRefCar.CurrentSectorIndex == 0 && aRefCar.NumberOfLapsCompleted <= 0)))
        {
            DrawCar(aGraphics, aRefCar, xAhead[carIndex], aTrackConstantCoordinate, qualifyingResult, anIsHorizontal, aFont, aCarPen, aCarBrush, aFontBrush, aListOfTextRectangles, drawTimeToCatch, drawCatchLocation);
        }
    }

    public void DrawBehindCar(Graphics aGraphics, GapTrackMapCar aRefCar, float aTrackConstantCoordinate, bool anIsHorizontal, Font aFont, Pen aCarPen, Brush aCarBrush, Brush aFontBrush, List<RectangleF> aListOfTextRectangles, int carIndex)
    {
        // True when on the same lap in the same or an earlier sector, or one lap down and in a
        // later sector.
        Func<bool> qualifyingResult = () =>
        {
            if ((NumberOfLapsCompleted == aRefCar.NumberOfLapsCompleted && CurrentSectorIndex <= aRefCar.CurrentSectorIndex) ||
                (NumberOfLapsCompleted == aRefCar.NumberOfLapsCompleted - 1 && CurrentSectorIndex > aRefCar.CurrentSectorIndex))
            {
                return true;
            }

            return false;
        };

        if (GapBehindReference != 0 || ((aRefCar.CurrentSectorIndex == 0 && aRefCar.NumberOfLapsCompleted <= 0)))
        {
            // Cars behind are drawn without a catch time or catch location.
            DrawCar(aGraphics, aRefCar, xBehind[carIndex], aTrackConstantCoordinate, qualifyingResult, anIsHorizontal, aFont, aCarPen, aCarBrush, aFontBrush, aListOfTextRectangles);
        }
    }

    /// <summary>
    /// Draws without the catch time and catch location.
    /// </summary>
    protected void DrawCar(Graphics aGraphics, GapTrackMapCar aRefCar, double aGap, float aTrackConstantCoordinate, Func<bool> anIsForPosition, bool anIsHorizontal, Font aFont, Pen aCarPen, Brush aCarBrush, Brush aFontBrush, List<RectangleF> aListOfTextRectangles)
    {
        DrawCar(aGraphics, aRefCar, aGap, aTrackConstantCoordinate, anIsForPosition, anIsHorizontal, aFont, aCarPen, aCarBrush, aFontBrush, aListOfTextRectangles, false, false);
    }

    /// <summary>
    /// aGap is the coordinate along the track axis, and double.MaxValue skips the car. A 20-pixel
    /// tick crosses the track, the label starts 16 pixels to the side, and the marker is moved off
    /// every rectangle in aListOfTextRectangles, then added to it so later cars avoid it.
    /// </summary>
    protected void DrawCar(Graphics aGraphics, GapTrackMapCar aRefCar, double aGap, float aTrackConstantCoordinate, Func<bool> anIsForPosition, bool anIsHorizontal, Font aFont, Pen aCarPen, Brush aCarBrush, Brush aFontBrush, List<RectangleF> aListOfTextRectangles, bool drawTimeToCatch, bool drawCatchLocation)
    {
        if (aGap != double.MaxValue)
        {
            if (anIsHorizontal)
            {
                aGraphics.DrawLine(aCarPen, new PointF((float)aGap, aTrackConstantCoordinate - 10), new PointF((float)aGap, aTrackConstantCoordinate + 10));
            }
            else
            {
                aGraphics.DrawLine(aCarPen, new PointF(aTrackConstantCoordinate - 10, (float)aGap), new PointF(aTrackConstantCoordinate + 10, (float)aGap));
            }

            var carString = CarID;

            var isForPosition = false;
            if (anIsForPosition())
            {
                isForPosition = true;
            }

            string timeRemainingToCatch = "";
            // N0 shows the time as a whole number with group separators.
            if (TimeToBeCatchedByReference != double.MaxValue && TimeToBeCatchedByReference > 0 && drawTimeToCatch == true)
            {
                timeRemainingToCatch = "\r\n" + TimeToBeCatchedByReference.ToString("N0");

            }

            string catchLocation = "";
            if (!string.IsNullOrEmpty(LineToBeCatchedByReference) && drawCatchLocation == true)
            {
                catchLocation = "\r\n" + LineToBeCatchedByReference;
            }

            RectangleF fontRect;

            // The whole multi-line text is measured, so the rectangle covers every line even
            // though the parts are drawn separately.
            var totalStringToDraw = carString;
            if (!string.IsNullOrEmpty(timeRemainingToCatch))
            {
                totalStringToDraw += timeRemainingToCatch;
            }

            if (!string.IsNullOrEmpty(catchLocation))
            {
                totalStringToDraw += catchLocation;
            }

            if (anIsHorizontal)
            {
                fontRect = DrawingFunctions.GetRectangleForStringFromTopCenter(new PointF((float)aGap, aTrackConstantCoordinate + 16), aGraphics, totalStringToDraw, aFont);

            }
            else
            {
                fontRect = DrawingFunctions.GetRectangleForStringFromLeftCenter(new PointF(aTrackConstantCoordinate + 16, (float)aGap), aGraphics, totalStringToDraw, aFont);
            }

            //calculate circle meeting square that both touch, similar to outer edges of triangle
            var diagonalLength = 0.5 * Math.Sqrt(Math.Pow(fontRect.Width, 2) + Math.Pow(fontRect.Height, 2));
            // The square's side equals the label's diagonal and is centred on the label; a 30 by
            // 40 label gives a half-diagonal of 25 and a 50 by 50 square.
            var x = fontRect.Location.X + (fontRect.Size.Width / 2f) - diagonalLength;
            var y = fontRect.Location.Y + (fontRect.Size.Height / 2f) - diagonalLength;



            var driverPointRect = new RectangleF((float)x, (float)y, (float)diagonalLength * 2, (float)diagonalLength * 2);

            var trackHeightCounter = 0;
            // Moves 2 pixels at a time away from the track until there is no overlap; the step
            // count later moves the label by the same distance.
            while (DrawingFunctions.DoesRectIntersect(aListOfTextRectangles, driverPointRect))
            {
                if (anIsHorizontal)
                {
                    driverPointRect.Location = new PointF(driverPointRect.Location.X, driverPointRect.Location.Y + 2);
                }
                else
                {
                    driverPointRect.Location = new PointF(driverPointRect.Location.X + 2, driverPointRect.Location.Y);
                }

                trackHeightCounter++;
            }

            if (anIsHorizontal)
            {
                fontRect.Location = new PointF(fontRect.Location.X, fontRect.Location.Y + (2 * trackHeightCounter));
            }
            else
            {
                fontRect.Location = new PointF(fontRect.Location.X + (2 * trackHeightCounter), fontRect.Location.Y);
            }

            aListOfTextRectangles.Add(driverPointRect);

            if (isForPosition)
            {
                aGraphics.FillRectangle(aCarBrush, driverPointRect);
            }
            else
            {
                aGraphics.FillEllipse(aCarBrush, driverPointRect);
            }

            // The car ID is drawn after the marker so it shows on top of it.
            aGraphics.DrawString(carString, aFont, aFontBrush, fontRect.Location);

            if (!string.IsNullOrEmpty(timeRemainingToCatch))
            {
                var font = new Font(aFont.Name, aFont.Size, FontStyle.Italic);

                aGraphics.DrawString(timeRemainingToCatch, font, aFontBrush, fontRect.Location);
            }

            if (!string.IsNullOrEmpty(catchLocation))
            {
                // Every part is drawn from the same point, so leading line breaks push it down.
                // The time lands on the second line, and the location gets one more break to land
                // on the third when a time is shown.
                if (TimeToBeCatchedByReference != double.MaxValue && TimeToBeCatchedByReference > 0 && drawTimeToCatch == true)
                {
                    catchLocation = "\r\n" + catchLocation;
                }

                var font = new Font(aFont.Name, aFont.Size, FontStyle.Underline);

                aGraphics.DrawString(catchLocation, font, aFontBrush, fontRect.Location);

            }
        }


    }
}
