/*
 * Shows an editable, reorderable list of StrategyOverviewParameter rows inside MainPanel and reads
 * back the parameter names chosen in them. An UpDownRemovableParameterManager owns the rows: the
 * add button asks it to build a new row from the factory, while AddParameter inserts a row the
 * caller built. GetSelectedParameters walks the manager's rows in order and collects each row's
 * selected value.
 */
using BeldeVel.Core.WinForms.UpDownItemManagement;

using System;
using System.Collections.Generic;

using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    public partial class StrategyOverviewParameterContainer : UserControl
    {
        private UpDownRemovableParameterManager<StrategyOverviewParameter> myUpDownRemovableParameterManager;

        public StrategyOverviewParameterContainer(string[] aPossibleParameters)
        {
            InitializeComponent();

            // The factory captures aPossibleParameters, so every row added through the button
            // offers the same choices and uses the one-argument constructor.
            myUpDownRemovableParameterManager = new UpDownRemovableParameterManager<StrategyOverviewParameter>(MainPanel, () =>
                {
                    return new StrategyOverviewParameter(aPossibleParameters);
                },
                new UpDownRemovableParameterOptions
                {
                    HeightPerElement = 30,
                    SpacingBetweenElements = 5,
                    WidthPerElements = 250,
                    UpDownRemovableParameterParentControlSizeOptions = eUpDownRemovableParameterParentControlSizeOptions.FixedHeight
                });
        }

        private void btn_AddNewChapter_Click(object sender, EventArgs e)
        {
            myUpDownRemovableParameterManager.AddElement();
        }

        /// <summary>
        /// Appends the provided parameter at the end of the list of control elements
        /// </summary>
        public void AddParameter(StrategyOverviewParameter aParameter)
        {
            // Lets callers add a row built with the two-argument constructor, so a particular
            // parameter is selected when the row appears.
            myUpDownRemovableParameterManager.AddElement(aParameter);
        }
        
        /// <summary>
        /// Gets the selected parameters in the shown comboboxes as an ordered list
        /// </summary>
        public List<string> GetSelectedParameters()
        {
            // Rows come back in the manager's current order, so the result follows the user's up
            // and down moves; with no rows the result is an empty list.
            var parameters = myUpDownRemovableParameterManager.GetElements();
            
            var result = new List<string>();

            foreach (var parameter in parameters)
            {
                result.Add(parameter.SelectedParameterValue);
            }

            return result;
        }
    }
}
