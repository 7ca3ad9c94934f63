// Stand-in for DevComponents.DotNetBar.ButtonX (DevComponents DotNetBar): a System.Windows.Forms.Button with the DotNetBar
// style, colour table, image position and toggle (AutoCheckOnClick/Checked) settings.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// DotNetBar's ButtonX paints itself rather than deriving from the Windows Forms Button, so
    /// Button behaviour seen here need not hold there.
    /// </summary>
    public class ButtonX : Button
    {
        private bool _checked;
        private eImagePosition _imagePosition;

        public ButtonX()
        {
            SubItems = new SubItemsCollection((BaseItem)null);
        }

        public event EventHandler CheckedChanged;

        public eDotNetBarStyle Style { get; set; }
        public eButtonColor ColorTable { get; set; }
        public eButtonStyle ButtonStyle { get; set; }
        public int SubItemsExpandWidth { get; set; }
        public bool GlobalItem { get; set; }
        public bool AutoCheckOnClick { get; set; }
        public bool AutoExpandOnClick { get; set; }
        public bool SplitButton { get; set; }
        public string Tooltip { get; set; } = "";
        public Size ImageFixedSize { get; set; }
        public Color TextColor { get => ForeColor; set => ForeColor = value; }
        public SubItemsCollection SubItems { get; }

        public eImagePosition ImagePosition
        {
            get => _imagePosition;
            set
            {
                _imagePosition = value;
                TextImageRelation = value == eImagePosition.Top ? TextImageRelation.ImageAboveText
                    : value == eImagePosition.Bottom ? TextImageRelation.TextAboveImage
                    : value == eImagePosition.Right ? TextImageRelation.TextBeforeImage : TextImageRelation.ImageBeforeText;
            }
        }

        public bool Checked
        {
            get => _checked;
            set
            {
                if (_checked == value) return;
                _checked = value;
                // Here the checked state shows only as a flat button style, whereas DotNetBar
                // paints it from the ColorTable.
                FlatStyle = value ? FlatStyle.Flat : FlatStyle.Standard;
                CheckedChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override void OnClick(EventArgs e)
        {
            if (AutoCheckOnClick) Checked = !Checked;
            base.OnClick(e);
        }
    }
}
