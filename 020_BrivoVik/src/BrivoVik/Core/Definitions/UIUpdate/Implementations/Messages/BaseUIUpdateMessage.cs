/*
 * Abstract base for UI update messages. It holds the item ID, which Newtonsoft.Json writes as
 * "id", plus the target control, the sender and a list of blacklisted IDs. Subclasses add their
 * own data and implement Clone by calling one of these constructors, so any field a constructor
 * does not take falls back to its default in the copy.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public abstract class BaseUIUpdateMessage : IUIUpdateMessage
    {
        public abstract IUIUpdateMessage Clone();

        #region Properties

        [JsonProperty(PropertyName = "id")]
        public string ItemID
        {
            // The setter is private, so only constructors and serializers can change the item ID.
            get => myItemID;
            private set => myItemID = value;
        }

        /// <summary>
        /// Read-only; only the three- and four-argument constructors can give it a value other than
        /// Guid.Empty.
        /// </summary>
        public Guid SenderID => mySenderID;

        public Guid TargetControlID
        {
            get => myTargetControlID;
            set => myTargetControlID = value;
        }

        public Guid[] BlackListedIDs
        {
            get { return myBlackListedIDs; }
            // Unlike the four-argument constructor, this setter stores null exactly as given.
            set { myBlackListedIDs = value; }
        }

        #endregion Properties

        #region Private members

        /// <summary>
        /// Protected so that subclasses can read it in their Clone methods.
        /// </summary>
        protected string myItemID;
        protected Guid myTargetControlID = Guid.Empty;
        /// <summary>
        /// Starts as an empty array, so a message that is never given a blacklist still has an
        /// array rather than null.
        /// </summary>
        private Guid[] myBlackListedIDs = new Guid[0];
        private Guid mySenderID = Guid.Empty;

        #endregion Private members

        #region Contructors

        /// <summary>
        /// Leaves the target, sender and blacklist at their defaults: Guid.Empty, Guid.Empty and an
        /// empty array.
        /// </summary>
        public BaseUIUpdateMessage(string anItemID)
        {
            myItemID = anItemID;
        }

        public BaseUIUpdateMessage(string anItemID, Guid aTargetControlID, Guid aSenderID)
        {
            myItemID = anItemID;
            myTargetControlID = aTargetControlID;
            mySenderID = aSenderID;
        }

        public BaseUIUpdateMessage(string anItemID, Guid aTargetControlID, Guid aSenderID, Guid[] aBlackListedIDs)
        {
            myItemID = anItemID;
            myTargetControlID = aTargetControlID;
            mySenderID = aSenderID;
            myBlackListedIDs = aBlackListedIDs;
            // A null blacklist becomes an empty array here, so readers of a message built this way
            // never get null.
            if (myBlackListedIDs == null)
            {
                myBlackListedIDs = new Guid[0];
            }
        }

        #endregion Contructors
    }
}
