/*
 * UI update message used either to ask about worksheets or to answer with a list of them. Every
 * constructor passes "All" as the first base argument, and the shorter forms fill the missing
 * target or sender with Guid.Empty.
 */
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Desktop.Definitions.Worksheet;
using System;
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.Worksheet
{
    public class WorksheetUIUpdateMessage : BaseUIUpdateMessage
    {
        public WorksheetUIUpdateMessage(Guid aTargetControlID, Guid aSenderID, WorksheetMessageType messageType, List<IWorksheetControl> worksheetControls) : base("All", aTargetControlID, aSenderID)
        {
            MessageType = messageType;
            WorksheetControls = worksheetControls;
        }

        /// <summary>
        /// Request form, with no target and no list, so WorksheetControls stays null.
        /// </summary>
        public WorksheetUIUpdateMessage(Guid aSenderID) : base("All", Guid.Empty, aSenderID)
        {
            MessageType = WorksheetMessageType.Request;
        }

        /// <summary>
        /// Reply form, in which the sender is Guid.Empty.
        /// </summary>
        public WorksheetUIUpdateMessage(Guid aTargetControlID, List<IWorksheetControl> worksheetControls) : base("All", aTargetControlID, Guid.Empty)
        {
            MessageType = WorksheetMessageType.ListOfWorksheets;
            WorksheetControls = worksheetControls;
        }

        public enum WorksheetMessageType
        {
            Request,
            ListOfWorksheets
        }

        public WorksheetMessageType MessageType { get; set; }

        public List<IWorksheetControl> WorksheetControls { get; set; }

        /// <summary>
        /// Rebuilds through the four-argument constructor, so the copy keeps the type and both ids
        /// and shares the same list instance instead of copying the list.
        /// </summary>
        public override BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage Clone()
        {
            return new WorksheetUIUpdateMessage(this.TargetControlID, this.SenderID, this.MessageType, this.WorksheetControls);
        }
    }
}
