/*
 * A safety car entry in the crossing order, drawn yellow with ClassPosition set to 1; its car ID
 * doubles as the safety car ID.
 */
using System;
using System.Drawing;
using System.Linq;

namespace BrivoVik.WinFormsControls.LiveCrossingOrder
{
    public class LiveCrossingOrderSafetyCar : LiveCrossingOrderCar
    {
        public string SafetyCarID
        {
            get
            {
                return CarID;
            }
        }

        public bool IsDeployed { get; set; }

        public bool IsMaybeEmergencyVehicle
        {
            // The check ignores letter case, so "MED1" counts as a possible emergency vehicle
            // while "SC2" and "sc2" do not.
            get { return !SafetyCarID.ToLower().Contains("sc"); }
        }

        public LiveCrossingOrderSafetyCar(string aSafetyCarID)
            : base(aSafetyCarID, Color.Yellow,"","")
        {
            ClassPosition = 1;
        }

    }

}
