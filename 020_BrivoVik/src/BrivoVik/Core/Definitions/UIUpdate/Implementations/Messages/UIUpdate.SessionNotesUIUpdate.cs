    /*
     * Defines a UI update message that carries one session note operation for a car: the note's
     * ID, its comment text, the session time and the operation kind. Unlike most messages here,
     * the constructor passes a real source control ID to the base as sender, and Clone keeps it by
     * passing SenderID together with ItemID and TargetControlID into the same constructor.
     */
    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    using System;
    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
    using Newtonsoft.Json;

    public class SessionNotesUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// No property here has a JsonProperty attribute, so each is serialized under its full
        /// name.
        /// </summary>
        public eSessionNoteOperation SessionNoteOperation { get; set; }

        public Guid NoteID { get; set;}

        public string Comments { get; set; }

        public double SessionTime { get; set; }

        /// <summary>
        /// The item ID is an empty string, NoteID is Guid.Empty and Comments is null until set.
        /// </summary>
        public SessionNotesUIUpdateMessage () : base ("") { /*for serialization*/ }

        public SessionNotesUIUpdateMessage (string aCarID, 
                                            Guid aTargetControlID, 
                                            Guid aSourceControlID, 
                                            Guid aNoteId, 
                                            string aComments, 
                                            double aSessionTime, 
                                            eSessionNoteOperation aSessionNoteOperation) : 
                                    base(aCarID,
                                         aTargetControlID,
                                         aSourceControlID)
        {
            NoteID = aNoteId;
            Comments = aComments;
            SessionTime = aSessionTime;
            SessionNoteOperation = aSessionNoteOperation;
        }

        public override IUIUpdateMessage Clone ()
        {
            // The base values are read through their public properties here, whereas most other
            // Clone methods read the protected fields myItemID and myTargetControlID.
            return new SessionNotesUIUpdateMessage (ItemID, 
                                                    TargetControlID, 
                                                    SenderID, 
                                                    NoteID, 
                                                    Comments, 
                                                    SessionTime, 
                                                    SessionNoteOperation);
        }
    }
