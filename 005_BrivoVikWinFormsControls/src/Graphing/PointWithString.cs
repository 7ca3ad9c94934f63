/*
 * Pairs two strings as X and Y, public fields the constructor sets.
 */
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing
{
    class PointWithString
    {
        public string X;
        public string Y;

        public PointWithString(string aX, string aY)
        {
            X = aX;
            Y = aY;
        }
    }
}
