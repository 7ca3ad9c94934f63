using System;

namespace BeldeVel.ReportGeneration
{
    /// <summary>
    /// container providing DLL globals and helper functions
    /// </summary>
    public static class Globals
    {
        #region enums

        public enum eChartType
        {
            Point = 0,
            Scatter = 1,
            Line = 3
        }

        /// <summary>
        ///  ItemLevel valid values to determine the level of func over which the function is executed
        /// </summary>
        public enum eItemLevel
        {
            /// <summary>
            /// no way of using predefined methods: only items explicitly referred to by value
            /// </summary>
            None = -1,

            /// <summary>
            /// ownerLevel = session
            /// </summary>
            Session = 0,

            /// <summary>
            /// ownerLevel = category
            /// </summary>
            Category = 1,

            /// <summary>
            /// ownerLevel = Car
            /// </summary>
            Car = 2,

            /// <summary>
            /// ownerLevel = driver
            /// </summary>
            Driver = 3,
            
            /// <summary>
            /// ownerLevel = stint
            /// </summary>
            Stint = 4
        }

        public enum eMarkerStyle
        {
            /// <summary>
            /// No Markers
            /// </summary>
            None = 0,

            /// <summary>
            ///  Circles
            /// </summary>
            Circle,

            /// <summary>
            /// Squares
            /// </summary>
            Square,

            /// <summary>
            /// rhombus
            /// </summary>
            Diamond,

            /// <summary>
            ///  isosceles triangle pointing up
            /// </summary>
            Triangle,

            /// <summary>
            /// Crosses
            /// </summary>
            Cross,

            /// <summary>
            /// Plus
            /// </summary>
            Plus,

            Star,

            /// <summary>
            /// Cross and plus drawn together
            /// </summary>
            Xor,

            /// <summary>
            /// Leaves the marker the control already shows
            /// </summary>
            DefaultMarkerStyle = -1,

            // Other spellings of the members above, used across the parts
            Default = DefaultMarkerStyle,
            No_Marker = None,
            FilledCircle = Circle,
            Rhombus = Diamond,
            X = Cross,
            PlusSign = Plus,
            Star5 = Star
        }

        public enum eFunctionReturnType
        {
            Unknown = -1,
            Scalar = 0,
            Vector = 1,
            Index = 2,

            // Other spellings of the members above, used across the parts
            NumericType = Scalar,
            Points = Vector,
            NumberSeries = Vector,
            ImageType = Vector,
            set = Vector
        }

        /// <summary>
        /// Flags values combine, so a report asking for both formats holds HTML | PDF = 3.
        /// </summary>
        [Flags]
        public enum eReportFormat
        {
            None = 0,
            HTML = 1,
            PDF = 2,

            // Other spellings of the members above, used across the parts
            HTML_Format = HTML,
            PDF_Format = PDF,
            Report_Document = HTML
        }

        /// <summary>
        /// Walks one level down the ownership chain. Stint is the deepest level and maps to None,
        /// so a walk starting at Session ends at None after five steps. None (-1) plus one gives
        /// Session.
        /// </summary>
        public static eItemLevel GetNextEnum(eItemLevel aValue)
        {
            if (aValue == eItemLevel.Stint) return eItemLevel.None;
            return (eItemLevel)((int)aValue + 1);
        }

        /// <summary>
        /// True only for Session through Stint (0..4). None and any out-of-range cast value give
        /// false.
        /// </summary>
        public static bool IsNotNoneEnum(eItemLevel aValue)
        {
            if ((int)aValue >= 0 && (int)aValue <= 4 ) 
                return true;
            return false;
        }
        #endregion
    }
}
