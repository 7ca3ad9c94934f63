/*
 * Models one race strategy as an ordered list of stints plus display and planning settings. Stints
 * added through AddStint, AddStints, Clone or AddLastStint are chained through PreviousStint and
 * NextStint, and RemoveStint re-links the neighbours before dropping an entry. Most settable
 * properties ignore unchanged values and otherwise raise PropertyChanged. Visibility, Plot and
 * Order changes also raise their own events, and setting the reference flag to true first raises
 * RequestClearReference. SaveToXML writes the settings and stints as child elements, which
 * LoadFromXML reads back by element name.
 */
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using System.ComponentModel;
using System.Xml;


# pragma warning disable 67

namespace BeldeVel.StrategySimulation.Strategy
{
    public class StrategyPlan : INotifyPropertyChanged, ISaveableToXML
    {
        public event EventHandler<EventArgs> VisibilityChanged;
        public event EventHandler<EventArgs> PlotChanged;
        public event EventHandler<EventArgs> OrderChanged;
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<EventArgs> RequestClearReference;

        /// <summary>
        /// Backing list for Stints. The Stints setter can swap it, and AddStint reads both the
        /// field and the property.
        /// </summary>
        protected HHBindingList<StrategyPlanStint> _stints = new HHBindingList<StrategyPlanStint>();
        private string _name = "";
        private bool _reference;
        private bool _fixOnTop;
        private bool _shouldShow = true;
        private bool _shouldPlot = true;
        private bool _sendToViewer = true;
        private bool _sendToSC = true;
        private double _fuelSave;
        private int _order = 0;
        private bool _fullTank;

        [Browsable(false)]
        public eStrategyPlanType PlanType { get; set; } = eStrategyPlanType.Custom;

        public StrategyPlan() : this(new List<StrategyPlanStint>())
        {
        }
        /// <summary>
        /// IsReference and FixOnTop are already false, so these two assignments raise no events.
        /// </summary>
        public StrategyPlan(string name) : this(new List<StrategyPlanStint>())
        {
            Name = name;
            IsReference = false;
            FixOnTop = false;
        }
        /// <summary>
        /// Every constructor ends here and gets a new random Id. The given stints are copied as
        /// they are, without setting PreviousStint or NextStint as AddStint does.
        /// </summary>
        public StrategyPlan(List<StrategyPlanStint> stints)
        {
            _stints.Clear();
            _stints.AddRange(stints);
            Id = Guid.NewGuid();
        }
        /// <summary>
        /// Settings go through the property setters after the stints are copied. A true isReference
        /// raises RequestClearReference, but no handler can be attached yet during construction.
        /// </summary>
        public StrategyPlan(string name, bool isReference, bool isOnTop, bool show, double fuelSave, List<StrategyPlanStint> stints, int extraStints = 0) : this(stints)
        {
            Name = name;
            IsReference = isReference;
            FixOnTop = isOnTop;
            ShouldShow = show;
            DeltaFuelTarget = fuelSave;
            ExtraStints = extraStints;
        }
        /// <summary>
        /// Appends a stint, links it both ways to the current last stint and returns its zero-based
        /// index, e.g. 0 for the first stint and 3 for the fourth.
        /// </summary>
        public int AddStint(StrategyPlanStint stint)
        {
            if (Stints.Count == 0)
            {
                Stints.Add(stint);
            }
            else
            {
                var previous = _stints[Stints.Count - 1];
                previous.NextStint = stint;
                stint.PreviousStint = previous;
                Stints.Add(stint);
            }
            return Stints.Count - 1;
        }
        /// <summary>
        /// Appends a copy of the last stint without its fuel saving. If that stint changed no
        /// tyres, it is switched to changing all tyres once it becomes second to last. The copy
        /// keeps the value it was cloned with.
        /// </summary>
        public void AddLastStint()
        {

            if (Stints.Count == 0)
                return;
            var stint = Stints.LastOrDefault();
            AddStint(stint.Clone(false));
            if (stint.TyresChanged != null && stint.TyresChanged == TyreChangeSetConstraint.None)
            {
                stint.TyresChanged = TyreChangeSetConstraint.All;
            }

        }
        /// <summary>
        /// Rebuilds the stints through AddStint, so the copy gets its own linked chain. The copy
        /// has a new Id unless useId is set. Besides the constructor's arguments, only ShouldPlot,
        /// SaveOneStop and SendToViewer are copied, and all other properties keep their defaults.
        /// </summary>
        public StrategyPlan Clone(bool useId, bool cloneFuelSaving = false)
        {
            var newStrategy = new StrategyPlan(Name, IsReference, FixOnTop, ShouldShow, DeltaFuelTarget, new List<StrategyPlanStint>(), ExtraStints);
            newStrategy.ShouldPlot = ShouldPlot;

            foreach (var stint in Stints)
            {
                newStrategy.AddStint(stint.Clone(cloneFuelSaving));
            }
            if (useId)
            {
                newStrategy.Id = Id;
            }

            newStrategy.SaveOneStop = SaveOneStop;

            newStrategy.SendToViewer = SendToViewer;

            return newStrategy;
        }
        /// <summary>
        /// Appends in order through AddStint, so the new stints are chained to the existing last
        /// stint and to each other.
        /// </summary>
        public void AddStints(List<StrategyPlanStint> stints)
        {
            foreach (var stint in stints)
            {
                AddStint(stint);
            }
        }
        /// <summary>
        /// Bridges the neighbours around the stint, or clears the one neighbour's link when the
        /// stint sits at either end. For example, removing B from A-B-C leaves A-C. The removed
        /// stint keeps its own Previous and Next references.
        /// </summary>
        public void RemoveStint(StrategyPlanStint stint)
        {
            if (stint.PreviousStint != null && stint.NextStint != null)
            {
                stint.PreviousStint.NextStint = stint.NextStint;
                stint.NextStint.PreviousStint = stint.PreviousStint;
            }
            else if (stint.PreviousStint != null)
            {
                stint.PreviousStint.NextStint = null;
            }
            else if (stint.NextStint != null)
            {
                stint.NextStint.PreviousStint = null;
            }
            Stints.Remove(stint);
        }
        /// <summary>
        /// Removes the stints one at a time and re-links after each. Removing B then C from A-B-C-D
        /// leaves A joined to D.
        /// </summary>
        public void RemoveStintRange(IEnumerable<StrategyPlanStint> stints)
        {
            foreach (var stint in stints)
            {
                RemoveStint(stint);
            }
        }
        /// <summary>
        /// Serialized to JSON under the short name st.
        /// </summary>
        [Browsable(false)]
        [Newtonsoft.Json.JsonProperty("st")]
        public HHBindingList<StrategyPlanStint> Stints { get => _stints; set => _stints = value; }
        [Browsable(false)]
        public double DeltaLapTime { get; set; }
        [Browsable(false)]
        public Guid Id { get; set; }
        public string Name { get => _name; set { if (_name == value) return; _name = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Name))); } }
        /// <summary>
        /// Setting true raises RequestClearReference before the field changes, so handlers run
        /// while this plan still reads false. Clearing the flag raises only PropertyChanged.
        /// </summary>
        [DisplayName("Refe\r\nrence")]
        public bool IsReference
        {
            get => _reference;
            set
            {
                if (value == _reference)
                    return;
                if (value)
                {
                    RequestClearReference?.Invoke(this, new EventArgs());
                }

                _reference = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsReference)));
            }
        }
        /// <summary>
        /// The DisplayName texts contain line breaks, which makes the display names span several
        /// lines.
        /// </summary>
        [DisplayName("Fix\r\nOn\r\nTop")]
        public bool FixOnTop { get => _fixOnTop; set { if (value == _fixOnTop) return; _fixOnTop = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(FixOnTop))); } }
        /// <summary>
        /// Raises VisibilityChanged before PropertyChanged.
        /// </summary>
        [DisplayName("Visi\r\nble")]
        public bool ShouldShow { get => _shouldShow; set { if (value == _shouldShow) return; _shouldShow = value; VisibilityChanged?.Invoke(this, new EventArgs()); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ShouldShow))); } }
        /// <summary>
        /// Raises PlotChanged before PropertyChanged. LoadFromXML writes the field directly and
        /// raises neither.
        /// </summary>
        [DisplayName("Plot")]
        public bool ShouldPlot { get => _shouldPlot; set { if (_shouldPlot == value) return; _shouldPlot = value; PlotChanged?.Invoke(this, new EventArgs()); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ShouldPlot))); } }
     
        [DisplayName("Send\r\nTo\r\nViewer")]
        public bool SendToViewer { get => _sendToViewer; set { if (value == _sendToViewer) return; _sendToViewer = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(SendToViewer))); } }

        [DisplayName("Send\r\nTo\r\nSC")]
        public bool SendToSC { get => _sendToSC; set { if (value == _sendToSC) return; _sendToSC = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(SendToSC))); } }

        [Browsable(false)]
        public double DeltaFuelTarget { get => _fuelSave; set { if (value == _fuelSave) return; _fuelSave = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(DeltaFuelTarget))); } }
        /// <summary>
        /// Raises OrderChanged before PropertyChanged.
        /// </summary>
        [DisplayName("Order")]
        public int Order { get => _order; set { if (_order == value) return; _order = value; OrderChanged?.Invoke(this, new EventArgs()); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Order))); } }
        /// <summary>
        /// Pushes the new value to every current stint and raises no PropertyChanged. Stints added
        /// later are not updated here.
        /// </summary>
        [Browsable(false)]
        public bool UseFullTank { get => _fullTank; set { if (_fullTank == value) return; _fullTank = value; foreach (var stint in Stints) { stint.UseFullTank = _fullTank; } } }
        [Browsable(false)]
        public eStrategyPlanSubType SubType { get; set; }
        [DisplayName("Extra\r\nStints")]
        public int ExtraStints { get; set; }

        [DisplayName("1 stop\r\nless")]
        public bool SaveOneStop { get; set; }
        [Browsable(false)]
        public Guid TyreStrategyId { get; set; }
        /// <summary>
        /// Doubles are written with the invariant culture so that LoadFromXML can parse them back
        /// with InvariantCulture. SubType is stored under the element name PlanSubType.
        /// SendToViewer, SendToSC, UseFullTank and TyreStrategyId are not written, so a load leaves
        /// them at their current values.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML(nameof(Name), Name, element);
            XMLHelperFunctions.WriteToXML(nameof(DeltaLapTime), DeltaLapTime.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML(nameof(Id), Id.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(Order), Order.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(IsReference), IsReference.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(FixOnTop), FixOnTop.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(ShouldShow), ShouldShow.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(ShouldPlot), ShouldPlot.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(DeltaFuelTarget), DeltaFuelTarget.ToStringInvariant(), element);

            XMLHelperFunctions.WriteToXML(nameof(PlanType), PlanType.ToString(), element);
            XMLHelperFunctions.WriteToXML("PlanSubType", SubType.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(ExtraStints), ExtraStints.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(SaveOneStop), SaveOneStop.ToString(), element);

            // Stints go into a StrategyStints child element with one StrategyStint element per
            // stint.
            var stintsElement = element.OwnerDocument.CreateElement("StrategyStints");
            element.AppendChild(stintsElement);
            XMLHelperFunctions.SaveISaveableList(Stints, stintsElement, "StrategyStint");
        }

        /// <summary>
        /// Reads child elements by name in any order and ignores names it does not know. Values go
        /// through the setters, so events fire as they do during editing, including
        /// RequestClearReference for a true IsReference. ShouldPlot is the only one set on the
        /// field directly. A malformed value makes the matching Parse call throw.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlElement childNode in element.ChildNodes)
            {
                switch (childNode.Name)
                {
                    case nameof(Name):
                        Name = childNode.InnerText;
                        break;
                    case nameof(DeltaLapTime):
                        DeltaLapTime = double.Parse(childNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(Id):
                        Id = Guid.Parse(childNode.InnerText);
                        break;
                    case nameof(Order):
                        Order = int.Parse(childNode.InnerText);
                        break;
                    case nameof(IsReference):
                        IsReference = bool.Parse(childNode.InnerText);
                        break;
                    case nameof(FixOnTop):
                        FixOnTop = bool.Parse(childNode.InnerText);
                        break;
                    case nameof(ShouldShow):
                        ShouldShow = bool.Parse(childNode.InnerText);
                        break;
                    case nameof(ShouldPlot):
                        _shouldPlot = bool.Parse(childNode.InnerText);
                        break;
                    case nameof(DeltaFuelTarget):
                        DeltaFuelTarget = double.Parse(childNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(PlanType):
                        PlanType = (eStrategyPlanType)Enum.Parse(typeof(eStrategyPlanType), childNode.InnerText);
                        break;
                    case "PlanSubType":
                        SubType = (eStrategyPlanSubType)Enum.Parse(typeof(eStrategyPlanSubType), childNode.InnerText);
                        break;
                    case nameof(ExtraStints):
                        ExtraStints = int.Parse(childNode.InnerText);
                        break;
                    case nameof(SaveOneStop):
                        SaveOneStop = bool.Parse(childNode.InnerText);
                        break;
                    case "StrategyStints":
                        // The factory supplies a new empty StrategyPlanStint for each
                        // StrategyStint element read.
                        XMLHelperFunctions.LoadISaveableList(Stints, childNode, "StrategyStint", () => new StrategyPlanStint());
                        break;
                }
            }
        }
    }

}
