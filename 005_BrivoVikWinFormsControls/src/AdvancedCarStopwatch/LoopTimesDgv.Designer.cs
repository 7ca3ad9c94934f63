using System;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch;

public class LoopTimesDgv : OptionsDGV<LoopTimes>
{
    #region Constructor

    public LoopTimesDgv() { InitializeComponent(); }
    public LoopTimesDgv(IContainer container)
    {
        container.Add(this);
        InitializeComponent();
    }

    #endregion
    #region Protected Methods

    protected override void Dispose(Boolean disposing) { if (disposing && components != null) { components.Dispose(); } base.Dispose(disposing); }

    #endregion
    #region Private Methods

    private void InitializeComponent() => components = new Container();

    #endregion
    #region Variables

    private IContainer? components = null;

    #endregion
}
