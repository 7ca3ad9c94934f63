using System.Threading;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Filtering;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.WinFormsControls.Tests;

/// <summary>
/// 013's DataDistribution as the program runs it for 005's scoreboards: made as the program's
/// start makes it, the scoreboards registered with it, timing messages fed through its feed queue
/// and the UI update tick run.
/// </summary>
internal static class LiveDataDistribution
{
    /// <summary>
    /// As the program's start makes it: UI update messages not blocked, its UI update timer and
    /// scoreboard thread started by the constructor.
    /// </summary>
    public static DataDistribution Start() =>
        new DataDistribution(false, new List<CarDataItem>(), new Random(), true, false, 0, new RaceProjectionSettingsContainer(), null, false, false);

    public static void StopAndClose(this DataDistribution aDataDistribution, Form aForm)
    {
        aDataDistribution.StopScoreboardMessageProcessingThread();
        aDataDistribution.StopUIUpdateTimer();
        aForm.Dispose();
    }

    /// <summary>
    /// Puts the worksheet on the form, shows the form and registers as the program's
    /// InitializeControl does: the worksheet's filter object first, then the worksheet.
    /// </summary>
    public static void ShowRegistered(this DataDistribution aDataDistribution, Form aForm, Control aWorksheet)
    {
        aForm.Controls.Add(aWorksheet);
        aForm.Show();
        if (aWorksheet is IFilterableControl filterable)
        {
            aDataDistribution.RegisterIUIUpdateControl(filterable.FilterObject);
        }
        aDataDistribution.RegisterIUIUpdateControl((IUIUpdateControl)aWorksheet);
    }

    public static void Feed(this DataDistribution aDataDistribution, params BaseTimingMessage[] aMessages)
    {
        aDataDistribution.TandSMessageReceiver.AddMessagesToQueue(aMessages.ToList());
    }

    /// <summary>
    /// Runs the UI update tick, as the program's timer does, until the condition holds.
    /// </summary>
    public static void TickUntil(this DataDistribution aDataDistribution, Func<bool> aCondition)
    {
        DateTime deadline = DateTime.Now.AddSeconds(20);
        while (!aCondition() && DateTime.Now < deadline)
        {
            aDataDistribution.UpdateUIControls();
            Application.DoEvents();
            Thread.Sleep(50);
        }
    }

    public static SessionInfoMessage RaceSession() =>
        new SessionInfoMessage("R1", "Race 1", eSessionType.eRace, new RMonitorProtocol(), DateTime.Now);

    public static CompetitorMessage Competitor(string aCarID, string aClass, string aTeam, string aMake) =>
        new CompetitorMessage(aCarID, aCarID, 0, 0, aClass, aTeam, aMake);

    /// <summary>
    /// A car crossing the line on the track (not in the pits).
    /// </summary>
    public static BasicTimeCrossingMessage Crossing(string aCarID, double aLapTime, int aLapNumber, double aTotalTime) =>
        new BasicTimeCrossingMessage(aCarID, aLapTime, aLapNumber, aTotalTime, false, true);
}
