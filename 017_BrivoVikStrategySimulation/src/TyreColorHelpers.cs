/*
 * Chooses the display colour for a tyre from its spec name and whether it has been reused, using a
 * fixed lookup table. A double stint overrides the table and gives white. Any combination that is
 * not in the table gives black. The timing variant shows a set that is reused but was not used at
 * the start of the session as the starred, unreused entry for its spec.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace BrivoVik.StrategySimulation
{
    public static class TyreColorHelpers
    {
        public static Color GetTyreColor(string specName, bool isReused, bool doubleStint)
        {
            // Double stint is checked before the spec name, so it always wins.
            if (doubleStint) return Color.White;

            // The match is on the exact, case-sensitive name together with the reused flag, and
            // each pair appears once in the table.
            var matchingItem = _colorsList.FirstOrDefault(x => x.Name == specName && x.Reused == isReused);
            if (matchingItem != null)
            {
                return matchingItem.Color;
            }
            return Color.Black;
        }

        public static Color GetTimingTyreColor(string specName, bool isReused, bool usedAtBeginningOfSession, bool doubleStint)
        {
            if (doubleStint) return Color.White;

            // For example, "M" that is reused but was not used at the start is looked up as "M*"
            // unreused rather than "M" reused. A reused set that was used at the start keeps its
            // plain reused entry.
            if (isReused && !usedAtBeginningOfSession)
            {
                specName += "*";
                isReused = false;
            }

            var matchingItem = _colorsList.FirstOrDefault(x => x.Name == specName && x.Reused == isReused);
            if (matchingItem != null)
            {
                return matchingItem.Color;
            }
            return Color.Black;
        }

        /// <summary>
        /// Six base names each have a starred variant, and each of those has an unreused and a
        /// reused row, giving 24 rows in all. Different names may share a colour.
        /// </summary>
        private static List<TyreColorItem> _colorsList = new()
        {
            new TyreColorItem("S", false, Color.FromArgb(137, 18, 190)),
            new TyreColorItem("S", true, Color.FromArgb(140, 96, 18)),
            new TyreColorItem("S*", false, Color.FromArgb(243, 105, 227)),
            new TyreColorItem("S*", true, Color.FromArgb(140, 96, 18)),
            new TyreColorItem("M", false, Color.FromArgb(0, 176, 80)),
            new TyreColorItem("M", true, Color.FromArgb(255, 192, 0)),
            new TyreColorItem("M*", false, Color.FromArgb(146, 208, 80)),
            new TyreColorItem("M*", true, Color.FromArgb(255, 192, 0)),
            new TyreColorItem("H", false, Color.FromArgb(255, 0, 0)),
            new TyreColorItem("H", true, Color.FromArgb(198, 89, 17)),
            new TyreColorItem("H*", false, Color.FromArgb(255, 151, 151)),
            new TyreColorItem("H*", true, Color.FromArgb(198, 89, 17)),
            new TyreColorItem("W", false, Color.FromArgb(137, 18, 190)),
            new TyreColorItem("W", true, Color.FromArgb(140, 96, 18)),
            new TyreColorItem("W*", false, Color.FromArgb(243, 105, 227)),
            new TyreColorItem("W*", true, Color.FromArgb(140, 96, 18)),
            new TyreColorItem("L", false, Color.FromArgb(217, 87, 0)),
            new TyreColorItem("L", true, Color.FromArgb(255, 255, 0)),
            new TyreColorItem("L*", false, Color.FromArgb(255, 161, 97)),
            new TyreColorItem("L*", true, Color.FromArgb(255, 255, 0)),
            new TyreColorItem("Q", false, Color.FromArgb(0, 176, 80)),
            new TyreColorItem("Q", true, Color.FromArgb(255, 192, 0)),
            new TyreColorItem("Q*", false, Color.FromArgb(146, 208, 80)),
            new TyreColorItem("Q*", true, Color.FromArgb(255, 192, 0))
        };
    }

    /// <summary>
    /// One row of the colour table, keyed by name and reused flag.
    /// </summary>
    public class TyreColorItem
    {
        public TyreColorItem(string name, bool reused, Color color)
        {
            Name = name;
            Reused = reused;
            Color = color;
        }

        public string Name { get; set; }
        public bool Reused { get; set; }
        public Color Color { get; set; }
    }
}
