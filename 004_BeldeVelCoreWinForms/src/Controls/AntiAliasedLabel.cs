/*
 * Sets anti-aliased text rendering on every paint, before Label draws its text.
 */
using System.ComponentModel;
using System.Drawing.Text;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.Controls
{
    /// <summary>
    /// A label whose text is drawn anti-aliased.
    /// </summary>
    public class AntiAliasedLabel : Label
    {
        public AntiAliasedLabel()
        {
        }

        public AntiAliasedLabel(IContainer container) : this()
        {
            container?.Add(this);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // This must come before base.OnPaint, because the base draws the text with whatever
            // hint the Graphics holds.
            e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias;
            base.OnPaint(e);
        }
    }
}
