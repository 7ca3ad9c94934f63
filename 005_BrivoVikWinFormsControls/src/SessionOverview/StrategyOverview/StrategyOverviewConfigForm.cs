/*
 * A dialog for editing the list of strategy overview parameters. The constructor runs the designer
 * layout, then puts a parameter container across all three columns of the top row and adds one
 * entry per current parameter, each built with the full list of possible parameters. DialogResult
 * starts as Cancel and only the OK button sets OK. Once the dialog closes, the caller reads the
 * selection through GetStrategyOverviewParameters.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

public partial class StrategyOverviewConfigForm : BaseHHForm
{
    public StrategyOverviewConfigForm(string[] aCurrentParameters, string[] aPossibleParameters)
    {
        InitializeComponent();

        // Preset to Cancel so that closing the window any way other than OK reports Cancel.
        this.DialogResult = DialogResult.Cancel;
        StrategyOverviewParameterContainer1 = new StrategyOverviewParameterContainer(aPossibleParameters);
        this.TableLayoutPanel1.Controls.Add(StrategyOverviewParameterContainer1, 0, 0);
        StrategyOverviewParameterContainer1.BackColor = Color.White;
        this.TableLayoutPanel1.SetColumnSpan(StrategyOverviewParameterContainer1, 3);
        StrategyOverviewParameterContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
        StrategyOverviewParameterContainer1.Location = new System.Drawing.Point(3, 3);
        StrategyOverviewParameterContainer1.Name = "StrategyOverviewParameterContainer1";
        StrategyOverviewParameterContainer1.Size = new System.Drawing.Size(407, 273);
        StrategyOverviewParameterContainer1.TabIndex = 0;

        // Entries are added in array order, one per element, so duplicate current parameters give
        // separate entries.
        foreach (string aParameter in aCurrentParameters)
        {
            StrategyOverviewParameterContainer1.AddParameter(new StrategyOverviewParameter(aParameter, aPossibleParameters));
        }
    }

    public List<string> GetStrategyOverviewParameters()
    {
        return this.StrategyOverviewParameterContainer1.GetSelectedParameters();
    }

    #region Event handlers
    /// <summary>
    /// User clicked on OK
    /// </summary>
    /// <param name="sender">the button</param>
    /// <param name="e">Event args</param>
    private void btn_Ok_Click(System.Object sender, System.EventArgs e)
    {
        this.DialogResult = DialogResult.OK;
    }

    /// <summary>
    /// User clicked the cancel button
    /// </summary>
    /// <param name="sender">the button</param>
    /// <param name="e">Event args</param>
    private void btn_Cancel_Click(System.Object sender, System.EventArgs e)
    {
        this.DialogResult = DialogResult.Cancel;
    }
    #endregion

}
