/*
 * Callback contract that receives scatter plot updates as IUIUpdateMessage objects.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public interface IScatterPlotDataCacheSubscriber
{
    void ReceiveScatterPlotUpdateMessage(IUIUpdateMessage message);
}
