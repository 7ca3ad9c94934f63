    /*
     * Defines a UI update message reporting the software's state and status plus two text
     * descriptions, one for the communication interface and one for the database interface. It is
     * addressed to item "All" with both a target and a source control ID, and Clone rebuilds it
     * from TargetControlID and SenderID so the copy keeps the original sender.
     */
    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class SoftwareStatusUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// None of these properties has a JsonProperty attribute, so each is serialized under its
        /// full name.
        /// </summary>
        public eSoftwareState SoftwareState { get; set; }
        public eSoftwareStatus SoftwareStatus { get; set; }

        public string CommunicationInterfaceString { get; set; }

        public string DatabaseInterfaceStatusString { get; set; }

        /// <summary>
        /// The item ID is an empty string here rather than "All".
        /// </summary>
        public SoftwareStatusUIUpdateMessage () : base ("") { /*for serialization*/ }

        /// <summary>
        /// The two strings are adjacent arguments, so passing them in the wrong order still
        /// compiles; the database string lands in DatabaseInterfaceStatusString.
        /// </summary>
        public SoftwareStatusUIUpdateMessage (Guid aTargetID, 
                                              Guid aSourceID,  
                                              eSoftwareState aSoftwareState, 
                                              eSoftwareStatus aSoftwareStatus,
                                              string aCommunicationInterfaceString,
                                              string aDatabaseInterfaceString) : 
                                                base ("All", aTargetID, aSourceID)
        {
            SoftwareState = aSoftwareState;
            SoftwareStatus = aSoftwareStatus;
            CommunicationInterfaceString = aCommunicationInterfaceString;
            DatabaseInterfaceStatusString = aDatabaseInterfaceString;
        }

        public override IUIUpdateMessage Clone ()
        {
            return new SoftwareStatusUIUpdateMessage (TargetControlID, 
                                                      SenderID, 
                                                      SoftwareState, 
                                                      SoftwareStatus,
                                                      CommunicationInterfaceString,
                                                      DatabaseInterfaceStatusString);
        }
    }
