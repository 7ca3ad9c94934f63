using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BeldeVel.Core;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    /// <summary>
    /// When one UIUpdateMessage wrapping a list of BaseUIUpdateMessages
    /// </summary>
    public class BulkRefreshDataUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// List of update messages
        /// </summary>
        [JsonProperty(PropertyName = "list")]
        public List<IUIUpdateMessage> ListOfUIUpdateMessages { get; set; }

        /// <summary>
        /// Since this one is going to include info that should be sent to any listener, no specific data makes sense and thus should be set to default value Guid.Empty
        /// </summary>
        public Guid RoutingId { get; } = Guid.Empty;

        public eBulkMessageSource BulkMessageSource { get; set; }

        /// <summary>
        /// Starts with an empty list so messages can be added one by one.
        /// </summary>
        public BulkRefreshDataUIUpdateMessage()
            : base("All")
        {
            ListOfUIUpdateMessages = new List<IUIUpdateMessage>();
        }

        /// <summary>
        /// This is the only constructor that keeps a sender ID. RoutingId stays Guid.Empty.
        /// </summary>
        public BulkRefreshDataUIUpdateMessage(Guid aTargetID, Guid senderId, List<IUIUpdateMessage> aList, eBulkMessageSource bulkMessageSource) : base("All", aTargetID, senderId)
        {
            ListOfUIUpdateMessages = aList;
            BulkMessageSource = bulkMessageSource;
        }

        /// <summary>
        /// The sender and RoutingId are both Guid.Empty.
        /// </summary>
        public BulkRefreshDataUIUpdateMessage(Guid aTargetID, List<IUIUpdateMessage> aList, eBulkMessageSource bulkMessageSource) : base("All", aTargetID, Guid.Empty)
        {
            ListOfUIUpdateMessages = aList;
            BulkMessageSource = bulkMessageSource;
        }
        /// <summary>
        /// Sets RoutingId, which a getter-only property allows only in a constructor. The sender is
        /// Guid.Empty.
        /// </summary>
        public BulkRefreshDataUIUpdateMessage(Guid aTargetID, List<IUIUpdateMessage> aList, Guid routingId, eBulkMessageSource bulkMessageSource) : base("All", aTargetID, Guid.Empty)
        {
            ListOfUIUpdateMessages = aList;
            RoutingId = routingId;
            BulkMessageSource = bulkMessageSource;
        }

        /// <summary>
        /// Copies the list but not the messages inside it, so both bulk messages hold the same
        /// inner messages.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new BulkRefreshDataUIUpdateMessage(TargetControlID, new List<IUIUpdateMessage>(ListOfUIUpdateMessages), RoutingId, BulkMessageSource);
        }
    }
}
