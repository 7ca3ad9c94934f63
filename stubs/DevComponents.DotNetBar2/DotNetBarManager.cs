// Stand-in for DevComponents.DotNetBar.DotNetBarManager (DevComponents DotNetBar), as the document docking of a user control or
// form: it knows the dock sites, lists their Bars, raises DockTabClosing/DockTabClosed/DockTabChange for them, and builds the
// document bars that a Definition names, with their docked items; SerializeItem/DeserializeItem carry each item's own data.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;

namespace DevComponents.DotNetBar
{
    public class DotNetBarManager : Component
    {
        private DockSite _fill, _left, _right, _top, _bottom;

        public DotNetBarManager() { }

        public DotNetBarManager(IContainer container) { container?.Add(this); }

        public event DockTabClosingEventHandler DockTabClosing;
        public event EventHandler DockTabClosed;
        public event DockTabChangeEventHandler DockTabChange;
        public event SerializeItemEventHandler SerializeItem;
        public event SerializeItemEventHandler DeserializeItem;

        /// <summary>
        /// AutoDispatchShortcuts is only kept in this stub; no key is routed to items, as DotNetBar
        /// does for the listed shortcuts.
        /// </summary>
        public List<eShortcut> AutoDispatchShortcuts { get; } = new List<eShortcut>();
        public string LicenseKey { get; set; }
        public bool EnableFullSizeDock { get; set; }
        public bool IncludeDockDocumentsInDefinition { get; set; }
        public Form ParentForm { get; set; }
        public UserControl ParentUserControl { get; set; }
        public eDotNetBarStyle Style { get; set; }
        /// <summary>
        /// The Toolbar dock sites are kept but not attached, so their bars get no Manager and are
        /// left out of Bars, unlike DotNetBar's list of all bars.
        /// </summary>
        public DockSite ToolbarBottomDockSite { get; set; }
        public DockSite ToolbarLeftDockSite { get; set; }
        public DockSite ToolbarRightDockSite { get; set; }
        public DockSite ToolbarTopDockSite { get; set; }

        public DockSite FillDockSite { get => _fill; set => _fill = Attach(value); }
        public DockSite LeftDockSite { get => _left; set => _left = Attach(value); }
        public DockSite RightDockSite { get => _right; set => _right = Attach(value); }
        public DockSite TopDockSite { get => _top; set => _top = Attach(value); }
        public DockSite BottomDockSite { get => _bottom; set => _bottom = Attach(value); }

        private DockSite Attach(DockSite site)
        {
            if (site != null)
            {
                site.Manager = this;
                foreach (Control c in site.Controls)
                    if (c is Bar b) b.Manager = this;
            }
            return site;
        }

        /// <summary>The bars of all dock sites, the document bars first.</summary>
        public List<Bar> Bars
        {
            get
            {
                var list = new List<Bar>();
                foreach (DockSite s in new[] { _fill, _left, _right, _top, _bottom })
                {
                    if (s == null) continue;
                    foreach (Control c in s.Controls)
                        if (c is Bar b && !b.IsDisposed) list.Add(b);
                }
                return list;
            }
        }

        /// <summary>
        /// The layout as XML. Setting it replaces the document bars of the fill dock site with one bar for each
        /// &lt;bar&gt; element under &lt;documents&gt;, named and shown as the element says, holding the docked items
        /// that the bar's &lt;items&gt; names. An item's own data (SerializeItem) is its &lt;custom&gt; element, which
        /// DeserializeItem hands back once the item is in its bar.
        /// </summary>
        public string Definition
        {
            // The layout written here keeps only each bar's name, text, visibility and docked
            // items, with no sizes or dock positions as in DotNetBar's definition.
            get
            {
                var docs = new XElement("documents", Bars.Select(b =>
                    new XElement("bar", new XAttribute("name", b.Name ?? ""), new XAttribute("text", b.Text ?? ""),
                        new XAttribute("visible", b.Visible ? "true" : "false"),
                        new XElement("items", b.Items.OfType<DockContainerItem>().Select(i =>
                            ItemElement(i))))));
                return new XElement("dotnetbar", new XAttribute("version", "6"), docs).ToString(SaveOptions.DisableFormatting);
            }
            set
            {
                // Loading rebuilds only the fill site's bars, taking every bar element anywhere in
                // the XML, where DotNetBar restores the whole layout.
                if (_fill == null || string.IsNullOrEmpty(value)) return;
                XElement root = XElement.Parse(value);
                foreach (Bar old in Bars.Where(b => b.Parent == _fill).ToList())
                {
                    _fill.Controls.Remove(old);
                    old.Dispose();
                }
                foreach (XElement e in root.Descendants("bar"))
                {
                    var bar = new Bar
                    {
                        Name = (string)e.Attribute("name") ?? "",
                        Text = (string)e.Attribute("text") ?? "",
                        LayoutType = eLayoutType.DockContainer,
                        Style = Style,
                        Manager = this
                    };
                    bar.Visible = (string)e.Attribute("visible") != "false";
                    _fill.Controls.Add(bar);
                    bar.Dock = DockStyle.Fill;
                    foreach (XElement i in e.Element("items")?.Elements("dockcontainer") ?? Enumerable.Empty<XElement>())
                    {
                        var item = new DockContainerItem((string)i.Attribute("name") ?? "", (string)i.Attribute("text") ?? "");
                        bar.Items.Add(item);
                        XElement custom = i.Element("custom");
                        var doc = new XmlDocument();
                        DeserializeItem?.Invoke(this, new SerializeItemEventArgs(item, custom == null ? null : (XmlElement)doc.ReadNode(custom.CreateReader())));
                    }
                }
            }
        }

        private XElement ItemElement(DockContainerItem i)
        {
            var e = new XElement("dockcontainer", new XAttribute("name", i.Name ?? ""), new XAttribute("text", i.Text ?? ""));
            var doc = new XmlDocument();
            XmlElement custom = doc.CreateElement("custom");
            SerializeItem?.Invoke(this, new SerializeItemEventArgs(i, custom));
            if (custom.HasAttributes || custom.HasChildNodes) e.Add(XElement.Parse(custom.OuterXml));
            return e;
        }

        internal void OnDockTabClosing(Bar bar, DockTabClosingEventArgs e) => DockTabClosing?.Invoke(bar, e);

        internal void OnDockTabClosed(Bar bar, DockContainerItem item) => DockTabClosed?.Invoke(item, EventArgs.Empty);

        internal void OnDockTabChange(Bar bar, DockTabChangeEventArgs e) => DockTabChange?.Invoke(bar, e);
    }
}
