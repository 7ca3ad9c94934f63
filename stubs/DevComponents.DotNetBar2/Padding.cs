// Stand-in for DevComponents.DotNetBar.Padding (DevComponents DotNetBar): four distances (left, right, top, bottom), turned into a
// Windows Forms Padding where one is expected.
namespace DevComponents.DotNetBar
{
    public class Padding
    {
        public Padding(int left, int right, int top, int bottom)
        {
            Left = left;
            Right = right;
            Top = top;
            Bottom = bottom;
        }

        public int Left { get; set; }
        public int Right { get; set; }
        public int Top { get; set; }
        public int Bottom { get; set; }

        public static implicit operator System.Windows.Forms.Padding(Padding p) =>
            new System.Windows.Forms.Padding(p.Left, p.Top, p.Right, p.Bottom);
    }
}
