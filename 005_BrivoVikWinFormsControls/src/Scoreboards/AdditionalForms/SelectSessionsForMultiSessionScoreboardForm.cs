using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;

namespace BrivoVik.WinFormsControls.Scoreboards.AdditionalForms
{
    /// <summary>
    /// Lets the user tick the stored sessions whose bests the multi-session scoreboard shows beside
    /// the live one. The sessions come from the session database, newest first; those given to the
    /// constructor start ticked.
    /// </summary>
    public class SelectSessionsForMultiSessionScoreboardForm : Form
    {
        private readonly CheckedListBox myListOfSessions = new CheckedListBox();
        private readonly List<Guid> mySessionIDs = new List<Guid>();

        public SelectSessionsForMultiSessionScoreboardForm(List<Guid> aSelectedSessions)
        {
            Text = "Select Sessions";
            Width = 420;
            Height = 480;
            StartPosition = FormStartPosition.CenterParent;

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            AcceptButton = ok;
            CancelButton = cancel;

            myListOfSessions.Dock = DockStyle.Fill;
            myListOfSessions.CheckOnClick = true;
            Controls.Add(myListOfSessions);
            Controls.Add(buttons);

            using (var db = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.PC))
            {
                foreach (var session in db.SessionTables.OrderByDescending(x => x.SessionStartTime).ToList())
                {
                    if (!Guid.TryParse(session.ID, out Guid id)) continue;
                    string name = string.IsNullOrEmpty(session.UserAppliedSessionName) ? session.SessionName : session.UserAppliedSessionName;
                    mySessionIDs.Add(id);
                    myListOfSessions.Items.Add(session.SessionStartTime.ToString("g") + "  " + name, aSelectedSessions.Contains(id));
                }
            }
        }

        /// <summary>
        /// The ticked stored sessions, then the live session last (it is always shown, ticked or
        /// not); the scoreboard takes the last one as the session whose laps arrive live.
        /// </summary>
        public List<Guid> GetAllSelectedSessions(Guid anActiveSessionID, string anActiveSessionName)
        {
            var answer = new List<Guid>();
            foreach (int index in myListOfSessions.CheckedIndices)
            {
                if (mySessionIDs[index] != anActiveSessionID)
                {
                    answer.Add(mySessionIDs[index]);
                }
            }
            answer.Add(anActiveSessionID);
            return answer;
        }
    }
}
