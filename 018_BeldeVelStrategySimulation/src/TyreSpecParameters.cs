/*
 * Describes a tyre specification and saves it as XML: degradation with factors for double stints
 * and reuse, lap time delta, usage limits, energy, and a wet flag. It also raises an event when
 * its name changes. The Name setter raises TyreSpecNameChanged with the old and new names before
 * storing the new one. LoadFromXML sets values through the properties. Loading a name that differs
 * from the current one therefore raises the event for any subscribers already attached. SaveToXML
 * writes, in invariant culture, the tags LoadFromXML reads.
 */
using BeldeVel.Core.NETStandard.Helpers;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Xml;

namespace BeldeVel.StrategySimulation
{
    public class TyreSpecParameters : ISaveableToXML
    {
        private Guid _id;
        /// <summary>
        /// Raised from the Name setter only when the value actually changes, and it carries both
        /// the old and the new name.
        /// </summary>
        public event EventHandler<TyreSpecNameChangedEventArgs> TyreSpecNameChanged;
        /// <summary>
        /// This is the default name until one is set or loaded. Because it sits in the backing
        /// field, setting it here raises no event.
        /// </summary>
        private string _name = "O";
        /// <summary>
        /// These defaults apply when the XML has no matching tag: a reuse factor of 0.9, MaxUsed of
        /// 999, and double stints allowed. The properties without initializers start at zero or
        /// false.
        /// </summary>
        public double ReusedDegradationFactor { get; set; } = 0.9;
        public int MaxUsed { get; set; } = 999;
        public bool CanDoubleStint { get; set; } = true;
        /// <summary>
        /// Each new spec gets its own Guid, which is replaced on load when a Guid tag exists.
        /// </summary>
        public TyreSpecParameters()
        {
            Id = Guid.NewGuid();
        }

        [Browsable(false)]
        public Guid Id
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }

        public string Name
        {
            get
            {
                return _name;
            }
            set
            {
                // String equality compares text, so assigning the same name again raises nothing;
                // null to null is also a no-op.
                if (_name == value)
                {
                    return;
                }
                // Notify listeners that the tyre spec name changed
                TyreSpecNameChanged?.Invoke(this, new TyreSpecNameChangedEventArgs(_name, value));
                // The name is stored after the event, so handlers still read the old value from
                // Name while they run. If a handler throws, the name is not changed.
                _name = value;
            }
        }

        public double Degradation
        {
            get;
            set;
        }

        public double DoubleStintDegradationFactor
        {
            get;
            set;
        }
        public double LapTimeDelta
        {
            get;
            set;
        }
        public int MinUsed
        {
            get;
            set;
        }

        public double MaxEnergy
        {
            get;
            set;
        }

        public bool IsWet
        {
            get;
            set;
        }

        public override string ToString()
        {
            return this.Name;
        }

        public void LoadFromXML(XmlElement element)
        {
            // Every child must be an element for the cast to work; unknown tags are skipped and
            // absent ones keep their current values.
            foreach (XmlElement child in element.ChildNodes)
            {
                switch (child.Name)
                {
                    case "Guid":
                        Id = Guid.Parse(child.InnerText);
                        break;
                    // This goes through the Name setter, so the change event can fire during
                    // loading.
                    case "Name":
                        this.Name = child.InnerText;
                        break;
                    case "Degradation":
                        this.Degradation = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    // The DoubleStintDegradation tag fills DoubleStintDegradationFactor, and
                    // SaveToXML writes the same tag name.
                    case "DoubleStintDegradation":
                        this.DoubleStintDegradationFactor = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "ReusedDegradationFactor":
                        this.ReusedDegradationFactor = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "LapTimeDelta":
                        this.LapTimeDelta = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "MinUsed":
                        this.MinUsed = int.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "MaxUsed":
                        this.MaxUsed = int.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "CanDoubleStint":
                        this.CanDoubleStint = bool.Parse(child.InnerText);
                        break;
                    case "MaxEnergy":
                        this.MaxEnergy = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "IsWet":
                        this.IsWet = bool.Parse(child.InnerText);
                        break;
                }
            }
        }

        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("Guid", Id.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML("ReusedSpec", Id.ToStringInvariant(), element);
            // Tag names here must match the cases in LoadFromXML for the values to come back on
            // load.
            XMLHelperFunctions.WriteToXML("Name", Name, element);
            XMLHelperFunctions.WriteToXML("Degradation", Degradation.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("DoubleStintDegradation", this.DoubleStintDegradationFactor.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("ReusedDegradationFactor", this.ReusedDegradationFactor.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("LapTimeDelta", this.LapTimeDelta.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("MinUsed", this.MinUsed.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("MaxUsed", this.MaxUsed.ToString(CultureInfo.InvariantCulture), element);
            // A bool formatted with invariant culture gives True or False, which bool.Parse reads
            // back.
            XMLHelperFunctions.WriteToXML("CanDoubleStint", this.CanDoubleStint.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("MaxEnergy", this.MaxEnergy.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("IsWet", this.IsWet.ToString(CultureInfo.InvariantCulture), element);
        }
    }

    /// <summary>
    /// Custom event args for communicating tyre spec name change
    /// </summary>
    public class TyreSpecNameChangedEventArgs : EventArgs
    {
        /// <summary>
        /// The old name of the tyre spec
        /// </summary>
        public string OldName;

        /// <summary>
        /// The new name of the tyre spec
        /// </summary>
        public string NewName;

        /// <summary>
        /// Initializes the arguments
        /// </summary>
        /// <param name="oldName">The old name for the tyre spec</param>
        /// <param name="newName">The new name for the tyre spec</param>
        public TyreSpecNameChangedEventArgs(string oldName, string newName)
        {
            OldName = oldName;
            NewName = newName;
        }

    }
}
