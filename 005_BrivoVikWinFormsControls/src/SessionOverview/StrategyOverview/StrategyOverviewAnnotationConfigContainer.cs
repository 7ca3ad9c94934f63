using System;
using System.Windows.Forms;
using BeldeVel.Core.WinForms.UpDownItemManagement;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    /// <summary>
    /// Container for the configurated annotations.
    /// </summary>
    public partial class StrategyOverviewAnnotationConfigContainer : UserControl
    {
        private UpDownRemovableParameterManager<StrategyOverviewAnnotationConfigControl> myUpDownRemovableParameterManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="StrategyOverviewAnnotationConfigContainer" />.
        /// </summary>
        public StrategyOverviewAnnotationConfigContainer()
        {
            InitializeComponent();

            // Must run after InitializeComponent, because MainPanel is created there. Rows are 521
            // wide, 30 high and 5 apart, and the panel's size is set to follow the number of rows.
            myUpDownRemovableParameterManager = new UpDownRemovableParameterManager<StrategyOverviewAnnotationConfigControl>(MainPanel,
                () => new StrategyOverviewAnnotationConfigControl(),
                new UpDownRemovableParameterOptions() { WidthPerElements = 521, HeightPerElement = 30, SpacingBetweenElements = 5, UpDownRemovableParameterParentControlSizeOptions = eUpDownRemovableParameterParentControlSizeOptions.AdjustSizeDependingOnElements });
        }

        /// <summary>
        /// Handler for btn_AddNewChapter.Click: Creates a new row of controls to enter an annotation.
        /// </summary>
        private void btn_AddNewChapter_Click(object sender, EventArgs e)
        {
            // The row comes from the factory given in the constructor.
            myUpDownRemovableParameterManager.AddElement();
        }

        /// <summary>
        /// Adds an existing annotation row.
        /// </summary>
        public void AddParameter(StrategyOverviewAnnotationConfigControl aParameter)
        {
            // The caller's row is added as is, without using the factory.
            myUpDownRemovableParameterManager.AddElement(aParameter);
        }

        /// <summary>
        /// Get the configurated annotations.
        /// </summary>
        /// <returns>The configurated annotations.</returns>
        public System.Collections.Generic.List<string> GetAnnotations()
        {
            var myElements = myUpDownRemovableParameterManager.GetElements();

            // One string per row, in the order GetElements returns them. With no rows the list is
            // empty, not null.
            var myAnnotations = new System.Collections.Generic.List<string>();
            foreach (var myElement in myElements)
            {
                myAnnotations.Add(myElement.GetAnnotation());
            }

            return myAnnotations;
        }
    }
}
