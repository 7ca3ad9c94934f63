/*
 * Marks a lap of a car with a validation status for a target control. The car ID is stored twice,
 * once as the base item ID and once as CarID. Clone takes CarID as the item ID: if CarID is
 * changed from "12" to "7" after construction, the copy's item ID is "7" while the original's
 * stays "12".
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class LapValidationUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        public LapValidationUIUpdateMessage() : base("")
        {
        }
        
        public LapValidationUIUpdateMessage(string aCarID,Guid aTargetControlID,int aLapNumber, LapValidationStatus validationStatus = LapValidationStatus.Invalid) :base(aCarID, aTargetControlID, Guid.Empty)
        {
            CarID = aCarID;
            LapNumber = aLapNumber;
            ValidationStatus = validationStatus;
        }

        #endregion

        #region Public Properties

        public string CarID { get; set; }
        public int LapNumber { get; set; }
        public LapValidationStatus ValidationStatus { get; set; }
        #endregion

        public override IUIUpdateMessage Clone()
        {
            return new LapValidationUIUpdateMessage(CarID, myTargetControlID,LapNumber, ValidationStatus);
        }
    }
}
