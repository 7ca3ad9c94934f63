/*
 * Carries the car IDs to highlight as a UI update message built with "All" and an explicit sender.
 */
using BeldeVel.Core;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class CarHighlightingUIUpdateMessage : BaseUIUpdateMessage
    {
        public string[] CarsToHighlight { get; set; }

        public CarHighlightingUIUpdateMessage(System.Guid aTargetControlID, System.Guid senderId, string[] carsToHighlight)
        : base("All", aTargetControlID, senderId)
        {
            CarsToHighlight = carsToHighlight;
        }

        /// <summary>
        /// The copy shares the same array of car IDs as the original.
        /// </summary>
        public override Interfaces.IUIUpdateMessage Clone()
        {
            return new CarHighlightingUIUpdateMessage(myTargetControlID, SenderID, CarsToHighlight);
        }
    }
}
