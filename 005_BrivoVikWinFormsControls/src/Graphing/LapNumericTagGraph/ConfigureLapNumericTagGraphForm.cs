/*
 * Shows a dialog that lets the user tick which lap numeric tags to plot. The constructor wraps
 * each definition in a UiLapNumericTagItemDefinition holding its selection flag, then binds the
 * wrappers to the tree. DataNodeCreated gives every bound node a checkbox and keeps the wrapper in
 * the node's Tag. AfterCheck writes each tick back into that wrapper, and
 * GetSelectedLapNumericTags reads the flags after the dialog closes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using DevComponents.AdvTree;
using BeldeVel.Core.NETStandard.Extensions;
using BrivoVik.Desktop.Definitions.PlugInFramework;

namespace BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph
{
    public partial class ConfigureLapNumericTagGraphForm : BaseHHForm
    {
        private HHBindingList<UiLapNumericTagItemDefinition> _lapNumericTagItemDefinition = new HHBindingList<UiLapNumericTagItemDefinition>();
        /// <summary>
        /// Cancel is the default result, so closing the window any way other than OK reports
        /// Cancel.
        /// </summary>
        public ConfigureLapNumericTagGraphForm(IEnumerable<LapNumericTagItemDefinition> lapNumericTagItemDefinition, IEnumerable<Guid> selectedTags)
        {
            InitializeComponent();

            // Set Dialog Result State
            this.DialogResult = DialogResult.Cancel;

            // An item starts ticked when its ID is in selectedTags. For example, definitions A, B
            // and C with selectedTags {B} give B IsSelected = true and the others false.
            _lapNumericTagItemDefinition.AddRange(lapNumericTagItemDefinition.Select(x => new UiLapNumericTagItemDefinition(x, selectedTags.Any(y => y == x.ID))));

            // Both handlers are attached before DataSource is assigned, so nodes built from the
            // list already get checkboxes and tags.
            tre_YAxisSelection.DataNodeCreated += Tre_YAxisSelection_DataNodeCreated;
            tre_YAxisSelection.AfterCheck += Tre_YAxisSelection_AfterCheck;
            tre_YAxisSelection.DataSource = _lapNumericTagItemDefinition;
            tre_YAxisSelection.DisplayMembers = nameof(LapNumericTagItemDefinition.DisplayName);

            // Adjust tree appearance to make it look more like a list
            tre_YAxisSelection.GridColumnLines = false;
            tre_YAxisSelection.ColumnsVisible = false;
            tre_YAxisSelection.ExpandWidth = 0;
            tre_YAxisSelection.Columns[0].Width.AutoSize = true;
        }

        /// <summary>
        /// The node that owns the cell carries the wrapper set in DataNodeCreated, so every tick
        /// change lands in _lapNumericTagItemDefinition.
        /// </summary>
        private void Tre_YAxisSelection_AfterCheck(object sender, AdvTreeCellEventArgs e)
        {
            ((UiLapNumericTagItemDefinition)e.Cell.Parent.Tag).IsSelected = e.Cell.Checked;
        }

        /// <summary>
        /// Returns IDs in the order of the original definitions; the list is empty when nothing is
        /// ticked.
        /// </summary>
        public List<Guid> GetSelectedLapNumericTags()
        {
            return _lapNumericTagItemDefinition.Where(x => x.IsSelected).Select(x => x.ID).ToList();
        }

        /// <summary>
        /// The checkbox state starts from the wrapper's IsSelected, which reflects the selectedTags
        /// passed to the constructor.
        /// </summary>
        private void Tre_YAxisSelection_DataNodeCreated(object sender, DevComponents.DotNetBar.Controls.DataNodeEventArgs e)
        {
            e.Node.CheckBoxVisible = true;
            e.Node.Tag = e.DataItem;
            e.Node.Checked = ((UiLapNumericTagItemDefinition)e.DataItem).IsSelected;
        }

        private void btn_Ok_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }
    }

    /// <summary>
    /// Copies the ID and display name of a definition into a new instance and adds a mutable
    /// selection flag used only by the configuration tree.
    /// </summary>
    public class UiLapNumericTagItemDefinition : LapNumericTagItemDefinition
    {
        public bool IsSelected { get; set; }

        public UiLapNumericTagItemDefinition(LapNumericTagItemDefinition baseItem, bool isSelected)   
            : base(baseItem.ID, baseItem.DisplayName)
        {
            IsSelected = isSelected;
        }
    }
}
