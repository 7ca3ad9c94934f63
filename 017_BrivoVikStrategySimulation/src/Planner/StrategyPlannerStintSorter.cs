/*
 * Orders planner stints by start time; while one stint is being dragged, it places the dragged
 * stint before or after each other stint by comparing the mouse X position with that stint's
 * horizontal centre, so the list follows the pointer.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace BrivoVik.StrategySimulation.Planner
{
    public class StrategyPlannerStintSorter : IComparer<StrategyPlannerStint>
    {
        Point myCurrentMouseLocation;

        public StrategyPlannerStintSorter(Point aCurrentMouseLocation)
        {
            myCurrentMouseLocation = aCurrentMouseLocation;
        }

        public int Compare(StrategyPlannerStint? x, StrategyPlannerStint? y)
        {
            if (ReferenceEquals(x, y))
            {
                return 0;
            }

            // If x is dragged, the mouse X is compared with y's centre. For example, y at X 100
            // with width 60 has centre 130, and mouse X 150 gives a positive result, so x sorts
            // after y. If both are dragged, this x branch is the one used.
            if (!x.Dragging && !y.Dragging)
            {
                return x.StartTime.CompareTo(y.StartTime);
            }
            else if (x.Dragging)
            {
                var rect = y.BoundingRect;
                return Convert.ToDouble(myCurrentMouseLocation.X).CompareTo(Convert.ToDouble(rect.X + (rect.Width / 2)));
            }
            else if (y.Dragging)
            {
                var rect = x.BoundingRect;
                return Convert.ToDouble(rect.X + (rect.Width / 2)).CompareTo(Convert.ToDouble(myCurrentMouseLocation.X));
            }

            return x.StartTime.CompareTo(y.StartTime);
        }
    }
}
