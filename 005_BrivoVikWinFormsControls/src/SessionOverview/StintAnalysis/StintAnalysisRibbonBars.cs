/*
 * A WinForms user control that hosts two DotNetBar ribbon bars: a graph options bar with check
 * boxes and a car graph type combo, and an export bar with one button. The items are public
 * fields, so the hosting code reads their state and subscribes to their events, since this control
 * attaches no handlers itself.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisRibbonBars : UserControl
    {
        private IContainer components;

        private DevComponents.DotNetBar.ItemContainer itemContainer1;

        public DevComponents.DotNetBar.CheckBoxItem chb_LapTimeSeriesVisible;

        public DevComponents.DotNetBar.CheckBoxItem chb_BestFitSeriesVisible;

        public DevComponents.DotNetBar.RibbonBar rbn_GraphOptions;

        public DevComponents.DotNetBar.CheckBoxItem chb_StintRaisingAverageVisible;

        private DevComponents.DotNetBar.ItemContainer itemContainer2;

        private DevComponents.DotNetBar.ItemContainer itemContainer3;

        private DevComponents.DotNetBar.LabelItem labelItem1;

        private DevComponents.Editors.ComboItem comboItem1;

        private DevComponents.Editors.ComboItem comboItem2;

        private DevComponents.Editors.ComboItem comboItem3;

        /// <summary>
        /// Its items are, in order, Average Lap Time, Base Lap Time, Degradation and All Laps, so
        /// any code reading SelectedIndex depends on that order.
        /// </summary>
        public DevComponents.DotNetBar.ComboBoxItem cmb_CarGraphType;

        private DevComponents.Editors.ComboItem comboItem4;

        public DevComponents.DotNetBar.CheckBoxItem chb_ShowIndividualLapsForCarGraphs;

        public DevComponents.DotNetBar.CheckBoxItem chb_PlotVersusStintLapNumber;

        /// <summary>
        /// Nested as a sub-item of chb_PlotVersusStintLapNumber rather than placed in a container.
        /// </summary>
        public DevComponents.DotNetBar.CheckBoxItem checkBoxItem3;

        public DevComponents.DotNetBar.CheckBoxItem checkBoxItem1;

        public DevComponents.DotNetBar.CheckBoxItem chb_CalculateRaisingAverage;

        private DevComponents.DotNetBar.ItemContainer itemContainer4;

        public DevComponents.DotNetBar.CheckBoxItem chb_BlackBackground;

        public DevComponents.DotNetBar.RibbonBar rbn_Export;

        private DevComponents.Editors.ComboItem comboItem5;

        private DevComponents.Editors.ComboItem comboItem6;

        private DevComponents.Editors.ComboItem comboItem7;

        private DevComponents.Editors.ComboItem comboItem8;

        /// <summary>
        /// Shows the CSV icon above its text.
        /// </summary>
        public DevComponents.DotNetBar.ButtonItem btn_ExportStints;

        public StintAnalysisRibbonBars()
        {
            InitializeComponent();
            // Must follow InitializeComponent, which adds the items. Index 0 selects Average Lap
            // Time so the combo does not start on its placeholder text.
            cmb_CarGraphType.SelectedIndex = 0;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Component Designer generated code

        /// <summary>
        /// Puts the graph options bar's items into three vertical containers: series toggles,
        /// calculation and appearance toggles, then the car graph type row. The export bar sits
        /// below it.
        /// </summary>
        private void InitializeComponent()
        {
            rbn_GraphOptions = new DevComponents.DotNetBar.RibbonBar();
            itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            chb_LapTimeSeriesVisible = new DevComponents.DotNetBar.CheckBoxItem();
            chb_BestFitSeriesVisible = new DevComponents.DotNetBar.CheckBoxItem();
            chb_PlotVersusStintLapNumber = new DevComponents.DotNetBar.CheckBoxItem();
            checkBoxItem3 = new DevComponents.DotNetBar.CheckBoxItem();
            chb_StintRaisingAverageVisible = new DevComponents.DotNetBar.CheckBoxItem();
            checkBoxItem1 = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            chb_CalculateRaisingAverage = new DevComponents.DotNetBar.CheckBoxItem();
            chb_BlackBackground = new DevComponents.DotNetBar.CheckBoxItem();
            chb_ShowIndividualLapsForCarGraphs = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            labelItem1 = new DevComponents.DotNetBar.LabelItem();
            cmb_CarGraphType = new DevComponents.DotNetBar.ComboBoxItem();
            comboItem1 = new DevComponents.Editors.ComboItem();
            comboItem2 = new DevComponents.Editors.ComboItem();
            comboItem3 = new DevComponents.Editors.ComboItem();
            comboItem4 = new DevComponents.Editors.ComboItem();
            rbn_Export = new DevComponents.DotNetBar.RibbonBar();
            comboItem5 = new DevComponents.Editors.ComboItem();
            comboItem6 = new DevComponents.Editors.ComboItem();
            comboItem7 = new DevComponents.Editors.ComboItem();
            comboItem8 = new DevComponents.Editors.ComboItem();
            btn_ExportStints = new DevComponents.DotNetBar.ButtonItem();
            SuspendLayout();
            // 
            // rbn_GraphOptions
            // 
            rbn_GraphOptions.AutoOverflowEnabled = true;
            // 
            // 
            // 
            rbn_GraphOptions.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            rbn_GraphOptions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            rbn_GraphOptions.ContainerControlProcessDialogKey = true;
            rbn_GraphOptions.DragDropSupport = true;
            rbn_GraphOptions.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] { itemContainer1, itemContainer4, itemContainer2 });
            rbn_GraphOptions.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            rbn_GraphOptions.Location = new Point(74, 35);
            rbn_GraphOptions.Name = "rbn_GraphOptions";
            rbn_GraphOptions.Size = new Size(635, 105);
            rbn_GraphOptions.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            rbn_GraphOptions.TabIndex = 0;
            rbn_GraphOptions.Text = "Graph Options";
            // 
            // 
            // 
            rbn_GraphOptions.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            rbn_GraphOptions.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer1
            // 
            // 
            // 
            // 
            itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer1.Name = "itemContainer1";
            itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_LapTimeSeriesVisible, chb_BestFitSeriesVisible, chb_PlotVersusStintLapNumber, chb_StintRaisingAverageVisible });
            // 
            // 
            // 
            itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_LapTimeSeriesVisible
            // 
            chb_LapTimeSeriesVisible.GlobalItem = false;
            chb_LapTimeSeriesVisible.Name = "chb_LapTimeSeriesVisible";
            chb_LapTimeSeriesVisible.Text = "Lap Time Series Visible";
            // 
            // chb_BestFitSeriesVisible
            // 
            chb_BestFitSeriesVisible.GlobalItem = false;
            chb_BestFitSeriesVisible.Name = "chb_BestFitSeriesVisible";
            chb_BestFitSeriesVisible.Text = "Best Fit Series Visible";
            // 
            // chb_PlotVersusStintLapNumber
            // 
            chb_PlotVersusStintLapNumber.GlobalItem = false;
            chb_PlotVersusStintLapNumber.Name = "chb_PlotVersusStintLapNumber";
            chb_PlotVersusStintLapNumber.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { checkBoxItem3 });
            chb_PlotVersusStintLapNumber.Text = "Plot vs. Stint Lap Number";
            // 
            // checkBoxItem3
            // 
            checkBoxItem3.Name = "checkBoxItem3";
            checkBoxItem3.Text = "Stint Raising Average Series Visible";
            // 
            // chb_StintRaisingAverageVisible
            // 
            chb_StintRaisingAverageVisible.GlobalItem = false;
            chb_StintRaisingAverageVisible.Name = "chb_StintRaisingAverageVisible";
            chb_StintRaisingAverageVisible.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { checkBoxItem1 });
            chb_StintRaisingAverageVisible.Text = "Stint Raising Average Series Visible";
            // 
            // checkBoxItem1
            // 
            checkBoxItem1.Name = "checkBoxItem1";
            checkBoxItem1.Text = "Stint Raising Average Series Visible";
            // 
            // itemContainer4
            // 
            // 
            // 
            // 
            itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer4.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer4.Name = "itemContainer4";
            itemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_CalculateRaisingAverage, chb_BlackBackground, chb_ShowIndividualLapsForCarGraphs });
            // 
            // 
            // 
            itemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_CalculateRaisingAverage
            // 
            chb_CalculateRaisingAverage.GlobalItem = false;
            chb_CalculateRaisingAverage.Name = "chb_CalculateRaisingAverage";
            chb_CalculateRaisingAverage.Text = "Calculate Raising Average";
            // 
            // chb_BlackBackground
            // 
            chb_BlackBackground.GlobalItem = false;
            chb_BlackBackground.Name = "chb_BlackBackground";
            chb_BlackBackground.Text = "Black Background";
            // 
            // chb_ShowIndividualLapsForCarGraphs
            // 
            chb_ShowIndividualLapsForCarGraphs.GlobalItem = false;
            chb_ShowIndividualLapsForCarGraphs.Name = "chb_ShowIndividualLapsForCarGraphs";
            chb_ShowIndividualLapsForCarGraphs.Text = "Show Laps on Car Graph";
            // 
            // itemContainer2
            // 
            // 
            // 
            // 
            itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer2.Name = "itemContainer2";
            itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { itemContainer3 });
            // 
            // 
            // 
            itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer3
            // 
            // 
            // 
            // 
            itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer3.Name = "itemContainer3";
            itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { labelItem1, cmb_CarGraphType });
            // 
            // 
            // 
            itemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem1
            // 
            labelItem1.Name = "labelItem1";
            labelItem1.Text = "Car Graph Type";
            // 
            // cmb_CarGraphType
            // 
            cmb_CarGraphType.ComboWidth = 100;
            cmb_CarGraphType.DropDownHeight = 106;
            cmb_CarGraphType.GlobalItem = false;
            cmb_CarGraphType.Items.AddRange(new object[] { comboItem1, comboItem2, comboItem3, comboItem4 });
            cmb_CarGraphType.Name = "cmb_CarGraphType";
            cmb_CarGraphType.Text = "comboBoxItem1";
            // 
            // comboItem1
            // 
            comboItem1.Text = "Average Lap Time";
            // 
            // comboItem2
            // 
            comboItem2.Text = "Base Lap Time";
            // 
            // comboItem3
            // 
            comboItem3.Text = "Degradation";
            // 
            // comboItem4
            // 
            comboItem4.Text = "All Laps";
            // 
            // rbn_Export
            // 
            rbn_Export.AutoOverflowEnabled = true;
            // 
            // 
            // 
            rbn_Export.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            rbn_Export.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            rbn_Export.ContainerControlProcessDialogKey = true;
            rbn_Export.DragDropSupport = true;
            rbn_Export.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] { btn_ExportStints });
            rbn_Export.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            rbn_Export.Location = new Point(74, 165);
            rbn_Export.Name = "rbn_Export";
            rbn_Export.Size = new Size(635, 105);
            rbn_Export.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            rbn_Export.TabIndex = 1;
            rbn_Export.Text = "Export";
            // 
            // 
            // 
            rbn_Export.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            rbn_Export.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // comboItem5
            // 
            comboItem5.Text = "Average Lap Time";
            // 
            // comboItem6
            // 
            comboItem6.Text = "Base Lap Time";
            // 
            // comboItem7
            // 
            comboItem7.Text = "Degradation";
            // 
            // comboItem8
            // 
            comboItem8.Text = "All Laps";
            // 
            // btn_ExportStints
            // 
            btn_ExportStints.Image = (Image)Properties.Resources.CSVFileIcon_48;
            btn_ExportStints.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            btn_ExportStints.Name = "btn_ExportStints";
            btn_ExportStints.SubItemsExpandWidth = 14;
            btn_ExportStints.Text = "Export Stints";
            // 
            // StintAnalysisRibbonBars
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(rbn_Export);
            Controls.Add(rbn_GraphOptions);
            Name = "StintAnalysisRibbonBars";
            Size = new Size(790, 287);
            ResumeLayout(false);
        }

        #endregion
    }
}
