/*
 * Hosts three fixed tabs, captioned Strategy Overview, Stint Graphs and Car Graphs, in a
 * DevExpress tabbed DocumentManager that fills its parent. The designer code declares one Document
 * per tab and gives each a ControlName string. The constructor creates the three panels.
 * View_QueryControl gives the view the panel whose field name matches the ControlName it asks for.
 * Read-only properties expose the panels so an owning worksheet can put its own controls in them.
 * Tabs cannot be closed, floated or pinned, and free layout mode is off.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevExpress.XtraBars.Docking2010;
using BeldeVel.Core.NETStandard.Helpers;
using Microsoft.EntityFrameworkCore;
using OxyPlot.Series;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisUserControl : System.Windows.Forms.UserControl
    {
        private DoubleBufferedPanel _strategyOverviewPanel;
        private Panel _stintGraphPanel;
        private Panel _carGraphPanel;
        private Control _currentParent;

        public DoubleBufferedPanel StrategyOverviewPanel
        {
            get
            {
                return _strategyOverviewPanel;
            }
        }

        public Panel StintGraphPanel
        {
            get
            {
                return _stintGraphPanel;
            }
        }

        public Panel CarGraphPanel
        {
            get
            {
                return _carGraphPanel;
            }
        }

        /// <summary>
        /// The panels are built in code rather than in InitializeComponent, so the tabbed view
        /// reaches them only through the QueryControl handler subscribed below. InitializeComponent
        /// must run first because it creates documentManager1 and tabbedView1.
        /// </summary>
        public StintAnalysisUserControl()
        {
            InitializeComponent();

            Dock = DockStyle.Fill;

            _strategyOverviewPanel = new DoubleBufferedPanel();
            // Lets the strategy overview tab scroll when the content the owner adds is larger than
            // the visible area.
            _strategyOverviewPanel.AutoScroll = true;

            //
            // documentManager1
            //
            documentManager1.View.QueryControl += View_QueryControl;
            tabbedView1.EnableFreeLayoutMode = DevExpress.Utils.DefaultBoolean.False;

            _stintGraphPanel = new Panel();

            _carGraphPanel = new Panel();
            documentManager1.View.DocumentProperties.AllowClose = false;
        }

        /// <summary>
        /// Finds a tab's content by its ControlName. The case strings must exactly match the
        /// ControlName values set in InitializeComponent. A document whose name matches no case
        /// gets no control assigned.
        /// </summary>
        private void View_QueryControl(object sender, DevExpress.XtraBars.Docking2010.Views.QueryControlEventArgs e)
        {
            switch (e.Document.ControlName)
            {
                case "_strategyOverviewPanel":
                    e.Control = _strategyOverviewPanel;
                    break;
                case "_stintGraphPanel":
                    e.Control = _stintGraphPanel;
                    break;
                case "_carGraphPanel":
                    e.Control = _carGraphPanel;
                    break;
            }
        }

        private void StintAnalysisUserControlV2_ParentChanged(object sender, EventArgs e)
        {
            if (_currentParent != null)
            {
                _currentParent.SizeChanged -= HandleParentSizeChanged;
            }

            _currentParent = Parent;

            if (_currentParent != null)
            {
                _currentParent.SizeChanged += HandleParentSizeChanged;
                HandleParentSizeChanged(null, null);
            }
        }

        private void HandleParentSizeChanged(object sender, EventArgs e)
        {
            if (Parent == null)
            {
                return;
            }

            documentManager1.View.ActivateDocument(_strategyOverviewPanel);
            RefreshDocumentManager();
        }

        public void RefreshDocumentManager()
        {
            documentManager1.Invalidate();
        }

        /// <summary>
        /// The components container owns the designer-created DevExpress objects, because each one
        /// was constructed with this.components, so disposing the container releases them.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DevExpress.XtraBars.Docking2010.Views.Tabbed.DockingContainer dockingContainer1 = new DevExpress.XtraBars.Docking2010.Views.Tabbed.DockingContainer();
            this.documentGroup1 = new DevExpress.XtraBars.Docking2010.Views.Tabbed.DocumentGroup(this.components);
            this.doc_StrategyOverview = new DevExpress.XtraBars.Docking2010.Views.Tabbed.Document(this.components);
            this.doc_Graph = new DevExpress.XtraBars.Docking2010.Views.Tabbed.Document(this.components);
            this.document1 = new DevExpress.XtraBars.Docking2010.Views.Tabbed.Document(this.components);
            this.documentManager1 = new DevExpress.XtraBars.Docking2010.DocumentManager(this.components);
            this.tabbedView1 = new DevExpress.XtraBars.Docking2010.Views.Tabbed.TabbedView(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.documentGroup1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.doc_StrategyOverview)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.doc_Graph)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.document1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.documentManager1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.tabbedView1)).BeginInit();
            this.SuspendLayout();
            // 
            // documentGroup1
            // 
            this.documentGroup1.Items.AddRange(new DevExpress.XtraBars.Docking2010.Views.Tabbed.Document[] {
            this.doc_StrategyOverview,
            this.doc_Graph,
            this.document1});
            // 
            // doc_StrategyOverview
            // 
            this.doc_StrategyOverview.Caption = "Strategy Overview";
            this.doc_StrategyOverview.ControlName = "_strategyOverviewPanel";
            // 
            // doc_Graph
            // 
            this.doc_Graph.Caption = "Stint Graphs";
            this.doc_Graph.ControlName = "_stintGraphPanel";
            // 
            // document1
            // 
            this.document1.Caption = "Car Graphs";
            this.document1.ControlName = "_carGraphPanel";
            // 
            // documentManager1
            // 
            this.documentManager1.ContainerControl = this;
            this.documentManager1.View = this.tabbedView1;
            this.documentManager1.ViewCollection.AddRange(new DevExpress.XtraBars.Docking2010.Views.BaseView[] {
            this.tabbedView1});
            // 
            // tabbedView1
            // 
            this.tabbedView1.DocumentGroups.AddRange(new DevExpress.XtraBars.Docking2010.Views.Tabbed.DocumentGroup[] {
            this.documentGroup1});
            this.tabbedView1.DocumentProperties.AllowFloat = false;
            this.tabbedView1.DocumentProperties.AllowFloatOnDoubleClick = false;
            this.tabbedView1.DocumentProperties.ShowPinButton = false;
            this.tabbedView1.Documents.AddRange(new DevExpress.XtraBars.Docking2010.Views.BaseDocument[] {
            this.doc_StrategyOverview,
            this.doc_Graph,
            this.document1});
            dockingContainer1.Element = this.documentGroup1;
            this.tabbedView1.RootContainer.Element = null;
            this.tabbedView1.RootContainer.Nodes.AddRange(new DevExpress.XtraBars.Docking2010.Views.Tabbed.DockingContainer[] {
            dockingContainer1});
            // 
            // StintAnalysisUserControlV2
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "StintAnalysisUserControlV2";
            this.Size = new System.Drawing.Size(792, 535);
            ((System.ComponentModel.ISupportInitialize)(this.documentGroup1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.doc_StrategyOverview)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.doc_Graph)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.document1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.documentManager1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.tabbedView1)).EndInit();
            this.ResumeLayout(false);

        }

        private IContainer components;
        private DevExpress.XtraBars.Docking2010.DocumentManager documentManager1;
        private DevExpress.XtraBars.Docking2010.Views.Tabbed.TabbedView tabbedView1;
        private DevExpress.XtraBars.Docking2010.Views.Tabbed.DocumentGroup documentGroup1;
        private DevExpress.XtraBars.Docking2010.Views.Tabbed.Document doc_StrategyOverview;
        private DevExpress.XtraBars.Docking2010.Views.Tabbed.Document doc_Graph;
        private DevExpress.XtraBars.Docking2010.Views.Tabbed.Document document1;

        #endregion
    }
}
