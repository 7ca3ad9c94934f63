/*
 * Builds a checkbox tree three levels deep (session, car, lap) from the query results, and tags
 * each lap node with a LapToGetGpsSpeeds filled from its session, car and lap. The AfterCheck
 * handler copies a tick the user makes on any node down to every node beneath it. GetSelectedLaps
 * then walks only the third level and returns the tags of the ticked lap nodes. A ticked session
 * or car therefore counts only through the lap ticks it pushed down.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// Lets the user tick stored laps for the GPS speed trace in a tree of sessions, cars and
    /// laps. The active session is listed first and opened; ticking a session or car ticks all
    /// the laps under it.
    /// </summary>
    public class SelectLapsForGPSAnalysisForm : Form
    {
        private readonly TreeView myTree = new TreeView();

        public SelectLapsForGPSAnalysisForm(List<GpsQuerySessionsCarsLaps> aListOfSessions, Guid anActiveSessionId)
        {
            Text = "Select Laps";
            Width = 420;
            Height = 560;
            StartPosition = FormStartPosition.CenterParent;

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            AcceptButton = ok;
            CancelButton = cancel;

            myTree.Dock = DockStyle.Fill;
            myTree.CheckBoxes = true;
            myTree.AfterCheck += HandleAfterCheck;
            Controls.Add(myTree);
            Controls.Add(buttons);

            // Sorting a bool in descending order puts true first: the session whose ID equals the
            // active Guid's string form leads, and the rest follow by start time, latest first.
            // The match compares strings, so SessionId must be in Guid.ToString()'s default form
            // (lowercase, hyphens) to count as active.
            foreach (var session in aListOfSessions.OrderByDescending(x => x.SessionId == anActiveSessionId.ToString()).ThenByDescending(x => x.SessionStartTime))
            {
                // "g" formats the start time as the current culture's short date and short time.
                var sessionNode = myTree.Nodes.Add(session.SessionStartTime.ToString("g") + "  " + session.SessionName);
                foreach (var car in session.CarsLaps)
                {
                    var carNode = sessionNode.Nodes.Add("Car " + car.CarID);
                    foreach (var lap in car.Laps)
                    {
                        var lapNode = carNode.Nodes.Add("Lap " + lap.LapNumber + "  " + LapTimeStrings.GetTimeStringTruncated(lap.LapTime));
                        // The tag carries what is needed to load the lap later; its Offset and
                        // Points keep their defaults of 0 and an empty list.
                        lapNode.Tag = new LapToGetGpsSpeeds
                        {
                            SessionID = session.SessionId,
                            SessionName = session.SessionName,
                            CarID = car.CarID,
                            LapID = lap.LapID,
                            LapNumber = lap.LapNumber,
                            LapTime = lap.LapTime,
                        };
                    }
                }

                // Only the active session starts opened; every other session starts collapsed,
                // with its nodes still ticked or unticked as set.
                if (session.SessionId == anActiveSessionId.ToString())
                {
                    sessionNode.Expand();
                }
            }
        }

        /// <summary>
        /// The ticked laps, in the order the tree lists them.
        /// </summary>
        public LapToGetGpsSpeeds[] GetSelectedLaps()
        {
            // Expects exactly three levels and reads the tag of every third-level node, so every
            // lap node must have been given a LapToGetGpsSpeeds tag. Session and car nodes are
            // never returned themselves.
            return myTree.Nodes.Cast<TreeNode>()
                .SelectMany(session => session.Nodes.Cast<TreeNode>())
                .SelectMany(car => car.Nodes.Cast<TreeNode>())
                .Where(lap => lap.Checked)
                .Select(lap => (LapToGetGpsSpeeds)lap.Tag)
                .ToArray();
        }

        private void HandleAfterCheck(object sender, TreeViewEventArgs e)
        {
            // Only the user's own ticks are passed down; the ticks set here come back with
            // ByMouse or ByKeyboard unset.
            if (e.Action == TreeViewAction.Unknown)
                return;

            // Unticking a session or car unticks every lap under it as well. Ticking a single lap
            // leaves its car and session nodes as they were.
            foreach (var node in Descendants(e.Node))
            {
                node.Checked = e.Node.Checked;
            }
        }

        /// <summary>
        /// Depth-first, pre-order: each child is yielded, then all of its descendants, before the
        /// next child.
        /// </summary>
        private static IEnumerable<TreeNode> Descendants(TreeNode aNode)
        {
            foreach (TreeNode child in aNode.Nodes)
            {
                yield return child;
                foreach (var grandChild in Descendants(child))
                    yield return grandChild;
            }
        }
    }
}
