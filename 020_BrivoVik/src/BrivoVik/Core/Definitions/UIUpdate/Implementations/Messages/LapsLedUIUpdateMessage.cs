/*
 * Reports how many laps a car has led. Only the one-argument base constructor is called, so no
 * target control or sender is passed in. Clone rebuilds the message from ItemID and LapsLed.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class LapsLedUIUpdateMessage : BaseUIUpdateMessage
    {
        public LapsLedUIUpdateMessage() : base("")
        {
        }

        public LapsLedUIUpdateMessage(string carId, int lapsLed) : base(carId)
        {
            LapsLed = lapsLed;
        }

        public int LapsLed { get; set; }

        public override IUIUpdateMessage Clone()
        {
            return new LapsLedUIUpdateMessage(ItemID, LapsLed);
        }
    }
}
