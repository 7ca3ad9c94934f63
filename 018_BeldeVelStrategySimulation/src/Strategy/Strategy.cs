/*
 * Models one planned stint of a race strategy as an editable row that raises change notifications,
 * and the results of running that plan. StrategyPlanStint keeps the user's inputs: laps, tyre
 * changes, tyre specs, fuel saving and pit options. It saves them as JSON under short keys or as
 * XML, and takes calculated values back through UpdateValuesFromResult. StrategyResult collects
 * result stints and laps, totals their laps and orders results so that more laps, then less time,
 * come first. StrategyResultLap holds per-lap timing and fuel, and TyreIdChangeEventArgs carries
 * an old and a new tyre spec name to a RequestChangeTyreIds handler.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Xml;
using Newtonsoft.Json;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.State;

namespace BeldeVel.StrategySimulation.Strategy
{
    /// <summary>
    /// The plan row for one stint. User inputs raise PropertyChanged only when they actually
    /// change. The "silent" methods write backing fields so callers can batch updates and notify
    /// afterwards. The Json-ignored nullable and string properties are outputs, filled by
    /// UpdateValuesFromResult.
    /// </summary>
    public class StrategyPlanStint : INotifyPropertyChanged, ISaveableToXML
    {
        public StrategyPlanStint(int numberOfLaps, bool maximize, bool timedFill, TyreSet<bool> tyresChanged, 
            TyreSet<Guid> tyreSpecIds, Guid engineMapId, TyreSet<bool> tyresReused, double fuelSaving = 0, double deltaLapTime = 0, bool useFullTank = false, string tyresNames = "", int extraLaps = 0, bool enforcePitTime = false, double enforcedPitTime = 0, double shortFillTime = 0, bool forceFullTank = false)
        {
            // Each instance gets a fresh Id, so a Clone never shares the Id of its source.
            Id = Guid.NewGuid();
            NumberOfLaps = numberOfLaps;
            Maximize = maximize;
            TimedFill = timedFill;
            TyresChanged = tyresChanged;
            TyreSpecIds = tyreSpecIds;
            EngineMapId = engineMapId;
            TyresReused = tyresReused;
            FuelSaving = fuelSaving;
            // FuelSaving goes through its setter, which also records the value as the
            // user-controlled fuel saving. If the value equals the starting 0, the setter returns
            // early, which leaves both fields at 0 anyway.
            UseFullTank = useFullTank;
            EnforcePitTime = enforcePitTime;
            EnforcedPitTime = enforcedPitTime;
            DeltaLapTime = deltaLapTime;
            ExtraLaps = extraLaps;
            ShortFillTime = shortFillTime;
            ForceFullTank = forceFullTank;
            TyresSpecNames = tyresNames;
        }

        public StrategyPlanStint()
        {
        }

        public event EventHandler<TyreIdChangeEventArgs> RequestChangeTyreIds;
        public event PropertyChangedEventHandler PropertyChanged;

        private string _tyreSpecNames = "";

        /// <summary>
        /// Passes _userControlledFuelSaving rather than the effective FuelSaving, so by default the
        /// clone starts from the user's value, not a system-calculated one. Calculated outputs and
        /// events are not carried over.
        /// </summary>
        public StrategyPlanStint Clone(bool cloneFuelSaving = false)
        {
            // TyresChanged is wrapped as a TyreChangeSetConstraint around its Clone(), so
            // SaveToXML's cast also works on a cloned stint.
            var c = new StrategyPlanStint(NumberOfLaps, Maximize, TimedFill, TyresChanged == null ? null : new TyreChangeSetConstraint(TyresChanged.Clone()), 
                TyreSpecIds == null ? null : new TyreSet<Guid>(TyreSpecIds), EngineMapId, TyresReused, _userControlledFuelSaving,
                DeltaLapTime, UseFullTank, TyresSpecNames, ExtraLaps, EnforcePitTime, EnforcedPitTime, ShortFillTime, ForceFullTank)
            {
                Auto = Auto,
                IgnoreFuelSaving = IgnoreFuelSaving,
                UseSystemCalculatedFuelSaving = UseSystemCalculatedFuelSaving,
                SystemCalculatedFuelSaving = SystemCalculatedFuelSaving
            };
            // With cloneFuelSaving the effective value is pushed through the setter. The setter
            // also stores it as the clone's user-controlled value, replacing the one passed to the
            // constructor.
            if(cloneFuelSaving)
            {
                c.FuelSaving = FuelSaving;
            }

            return c;
        }

        [JsonIgnore]
        [Browsable(false)]
        public StrategyPlan Strategy { get; set; }
        [JsonIgnore]
        [Browsable(false)]
        public Guid Id { get; set; }
        [JsonIgnore]
        [Browsable(false)]
        public StrategyPlanStint NextStint { get; set; }
        [JsonIgnore]
        [Browsable(false)]
        public StrategyPlanStint PreviousStint { get; set; }

        /// <summary>
        /// The stored key names in the JsonProperty attributes ("nl", "m", "tf" and so on) are what
        /// saved JSON is read back by, so renaming them makes saved data unreadable.
        /// </summary>
        private int _numberOfLaps;
        [JsonProperty("nl")]
        [DisplayName("Req\r\nLaps")]
        public int NumberOfLaps
        {
            get { return _numberOfLaps; }
            set
            {
                if (value == _numberOfLaps)
                {
                    return;
                }
                _numberOfLaps = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(NumberOfLaps)));
            }
        }

        /// <summary>
        /// Changes the lap count without raising PropertyChanged. Pair it with NotifyLapsUpdated
        /// once a batch of updates is done.
        /// </summary>
        public void UpdateNumberOfLapsSilent(int value)
        {
            _numberOfLaps = value;
        }
        /// <summary>
        /// Raises notifications for both Maximize and NumberOfLaps, so a listener refreshes the two
        /// related values together after silent updates.
        /// </summary>
        public void NotifyLapsUpdated()
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Maximize)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(NumberOfLaps)));
        }

        [JsonProperty("m")]
        [DisplayName("Maxi\r\nmize\r\nLaps")]
        public bool Maximize { get; set; }

        private int _extraLaps;
        /// <summary>
        /// ExtraLaps has no JsonProperty attribute, so Json.NET saves it under its own property
        /// name.
        /// </summary>
        [DisplayName("Extra\r\nLaps")]
        public int ExtraLaps
        {
            get
            {
                return _extraLaps;
            }
            set
            {
                if(_extraLaps == value)
                {
                    return;
                }
                _extraLaps = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ExtraLaps)));
            }
        }

        [JsonProperty("tf")]
        [Browsable(false)]
        public bool TimedFill { get; set; }

        /// <summary>
        /// Setting this does not raise PropertyChanged. It raises RequestChangeTyreIds with the old
        /// and new names before storing, so a handler can still read the previous value from the
        /// stint. UpdateTyresSilent is the opposite: it notifies but sends no request.
        /// </summary>
        [JsonIgnore]
        [DisplayName("Tyres\r\nName")]
        public string TyresSpecNames
        {
            get
            {
                return _tyreSpecNames;
            }
            set
            {
                if(_tyreSpecNames == value)
                {
                    return;
                }
                RequestChangeTyreIds?.Invoke(this, new TyreIdChangeEventArgs(_tyreSpecNames, value));
                _tyreSpecNames = value;   
            }
        }
        /// <summary>
        /// Stores the name and raises PropertyChanged, without raising RequestChangeTyreIds.
        /// </summary>
        public void UpdateTyresSilent(string value)
        {
            _tyreSpecNames = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TyresSpecNames)));
        }

        [JsonProperty("tc")]
        [Browsable(false)]
        public TyreSet<bool> TyresChanged { get; set; }
        /// <summary>
        /// A four-character text form of TyresChanged in FL, FR, RL, RR order: 'X' means the tyre
        /// is changed and '-' means it is kept. For example, fronts only gives "XX--".
        /// </summary>
        [JsonIgnore]
        [DisplayName("Tyres\r\nChanged")]
        public string TyresChangedString
        {
            get
            {
                if(TyresChanged == null)
                {
                    return "";
                }
                return GetChangeStringFromTyreSet(TyresChanged);
            }
            set
            {
                // Input is ignored when there is no tyre set, when it matches
                // TyresChanged.ToString(), or when it is shorter than four characters. Characters
                // after the fourth are never read.
                if(TyresChanged == null || TyresChanged.ToString() == value || value.Length < 4)
                {
                    return;
                }
                // Position i sets TyresChanged[i]: 'x' or 'X' sets true, '-' sets false, and any
                // other character leaves that tyre as it was. For example, "X-?X" sets index 0
                // true, index 1 false, leaves index 2 and sets index 3 true.
                for(int i = 0; i < 4; i++)
                {
                    var l = value.Substring(i, 1);
                    if(l.ToLower() == "x")
                    {
                        TyresChanged[i] = true;
                    }
                    else if (l == "-")
                    {
                        TyresChanged[i] = false;
                    }
                }
                // Raised after every accepted string, even when no tyre flag actually changed.
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TyresChangedString)));
            }
        }
        private string GetChangeStringFromTyreSet(TyreSet<bool> changeSet)
        {
            return $"{(changeSet.FL ? 'X' : '-')}{(changeSet.FR ? 'X' : '-')}{(changeSet.RL ? 'X' : '-')}{(changeSet.RR ? 'X' : '-')}";
        }

        [JsonProperty("tid")]
        [Browsable(false)]
        public TyreSet<Guid> TyreSpecIds { get; set; }
        [JsonProperty("eid")]
        [Browsable(false)]
        public Guid EngineMapId { get; set; }
        [JsonProperty("tru")]
        [Browsable(false)]
        public TyreSet<bool> TyresReused { get; set; }
        /// <summary>
        /// Has no JsonIgnore, so Json.NET saves it under its property name. It is also written to
        /// XML.
        /// </summary>
        [Browsable(false)]
        public double GreenFuelConsumption { get; set; }

        private bool _useFullTank;
        [DisplayName("Full\r\nTank")]
        public bool UseFullTank
        {
            get
            {
                return _useFullTank;
            }
            set
            {
                if(_useFullTank == value)
                {
                    return;
                }
                _useFullTank = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(UseFullTank)));
            }
        }

        [DisplayName("Set\r\nPit\r\nTime")]
        public bool EnforcePitTime { get; set; }
        [DisplayName("Pit\r\nTime")]
        public double EnforcedPitTime { get; set; }

        /// <summary>
        /// _fuelSaving is the value in effect. It may be the user's value or a system value set by
        /// UpdateFuelSaving. _userControlledFuelSaving remembers what the user last entered, so it
        /// can be restored.
        /// </summary>
        private double _fuelSaving;
        [DisplayName("Fuel\r\nSave")]
        public double FuelSaving
        {
            get
            {
                return _fuelSaving;
            }
            set
            {
                if(_fuelSaving == value)
                {
                    return;
                }
                _fuelSaving = value;
                // Any set through the property counts as user input, including sets made during
                // Clone and LoadFromXML.
                _userControlledFuelSaving = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(FuelSaving)));
            }
        }
        private double _userControlledFuelSaving = 0;

        [DisplayName("ShFill\r\nTime")]
        public double ShortFillTime { get; set; }
        [Browsable(false)]
        public double DeltaLapTime { get; set; }
        [Browsable(false)]
        public bool ForceFullTank { get; set; }

        /// <summary>
        /// The three properties below are runtime flags. They are not saved to JSON or XML, but
        /// Clone copies them.
        /// </summary>
        [JsonIgnore]
        [Browsable(false)]
        public bool IgnoreFuelSaving { get; set; }
        [JsonIgnore]
        [Browsable(false)]
        public bool UseSystemCalculatedFuelSaving { get; set; }
        [JsonIgnore]
        [Browsable(false)]
        public double SystemCalculatedFuelSaving { get; set; }

        /// <summary>
        /// The nullable properties below stay null until UpdateValuesFromResult fills them from a
        /// calculated result stint.
        /// </summary>
        [JsonIgnore]
        [DisplayName("# of\r\nlaps")]
        public int? ResultingLaps { get; set; }
        [JsonIgnore]
        [DisplayName("Fuel\r\nper\r\nlap")]
        public double? FuelConsumption { get; set; }
        [JsonIgnore]
        [DisplayName("Stop\r\nTime")]
        public double? StopTime { get; set; }
        [JsonIgnore]
        [DisplayName("Fuel\r\nTime")]
        public double? FuelTime { get; set; }
        [JsonIgnore]
        [DisplayName("Start\r\nFuel")]
        public double? StartFuel { get; set; }
        [JsonIgnore]
        [DisplayName("End\r\nFuel")]
        public double? EndFuel { get; set; }
        [JsonIgnore]
        [DisplayName("Stint\r\nCons")]
        public double? FuelUsed { get; set; }
        [JsonIgnore]
        [DisplayName("Start\r\nLap")]
        public int? StartLap { get; set; }
        [JsonIgnore]
        [DisplayName("End\r\nLap")]
        public int? EndLap { get; set; }

        [JsonIgnore]
        [DisplayName("Start\r\nTime")]
        public string StartTime { get; set; } = "";
        [JsonIgnore]
        [DisplayName("End\r\nTime")]
        public string EndTime { get; set; } = "";
        [JsonIgnore]
        [DisplayName("Stint\r\nTime")]
        public string TotalTime { get; set; } = "";

        public bool Auto { get; set; } = true;

        /// <summary>
        /// With useUserDefined, restores the remembered user value, returning without an event if
        /// it is already in effect. Otherwise it applies value as the effective saving and leaves
        /// the user's value untouched, so a later call with true can bring it back. updateProperty
        /// false lets a caller skip the notification.
        /// </summary>
        public void UpdateFuelSaving(bool useUserDefined, double value = 0, bool updateProperty = true)
        {
            if(useUserDefined)
            {
                if(_fuelSaving == _userControlledFuelSaving)
                {
                    return;
                }
                _fuelSaving = _userControlledFuelSaving;
            }
            else
            {
                _fuelSaving = value;
            }
            {
                if (updateProperty)
                {
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(FuelSaving)));
                }
            }
        }
        /// <summary>
        /// Changes only the remembered user value. FuelSaving keeps its effective value until
        /// UpdateFuelSaving(true) is called.
        /// </summary>
        public void ForceUserControlledFuelSaving(double value)
        {
            _userControlledFuelSaving = value;
        }

        /// <summary>
        /// Copies a calculated stint back into this row for display. Time values are formatted from
        /// their absolute values.
        /// </summary>
        public void UpdateValuesFromResult(StrategyResultStint resultStint)
        {
            StartFuel = resultStint.StartFuel;
            EndFuel = resultStint.EndFuel;
            FuelUsed = resultStint.FuelConsumed;
            FuelTime = resultStint.FuelTime;
            StopTime = resultStint.PitStopTime;
            FuelConsumption = resultStint.FuelConsumption;

            StartTime = LapTimeStrings.GetTimeString(Math.Abs(resultStint.StartTime));
            EndTime = LapTimeStrings.GetTimeString(Math.Abs(resultStint.EndTime));
            TotalTime = LapTimeStrings.GetTimeString(Math.Abs(resultStint.Time));

            StartLap = resultStint.StartLap;
            EndLap = resultStint.EndLap;

            // A maximized stint takes its lap count from the result. It is written to the field
            // directly, so setting it raises no NumberOfLaps notification.
            if(Maximize)
            {
                _numberOfLaps = resultStint.NumberOfLaps;
            }
            ResultingLaps = resultStint.NumberOfLaps;

            // Only one notification is raised, named StartFuel, for all the values copied above.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(StartFuel)));
        }

        /// <summary>
        /// Writes one child element per setting. Doubles use invariant formatting so LoadFromXML
        /// can parse them with InvariantCulture. Bools are written as "True"/"False", which
        /// bool.Parse reads back.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML(nameof(NumberOfLaps), NumberOfLaps.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(Maximize), Maximize.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(ExtraLaps), ExtraLaps.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(TimedFill), TimedFill.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(EngineMapId), EngineMapId.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(GreenFuelConsumption), GreenFuelConsumption.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML(nameof(UseFullTank), UseFullTank.ToString(), element);
            // The user-controlled value is saved rather than the effective FuelSaving, so a
            // system-calculated saving is not kept in the file.
            XMLHelperFunctions.WriteToXML(nameof(FuelSaving), _userControlledFuelSaving.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML(nameof(TyresSpecNames), TyresSpecNames, element);
            XMLHelperFunctions.WriteToXML(nameof(EnforcePitTime), EnforcePitTime.ToString(), element);
            XMLHelperFunctions.WriteToXML(nameof(EnforcedPitTime), EnforcedPitTime.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML(nameof(ShortFillTime), ShortFillTime.ToStringInvariant(), element);

            if(TyresChanged != null)
            {
                // TyresChanged is written only when present. The cast expects the runtime type to
                // be TyreChangeSetConstraint, which is what Clone and LoadFromXML assign.
                var c = element.OwnerDocument.CreateElement(nameof(TyresChanged));
                ((TyreChangeSetConstraint)TyresChanged).SaveToXML(c);
                element.AppendChild(c);
            }
            // The four tyre spec Guids are nested under a TyreSpecIds element, one child per
            // wheel.
            var e = element.OwnerDocument.CreateElement(nameof(TyreSpecIds));
            element.AppendChild(e);
            XMLHelperFunctions.WriteToXML(nameof(TyreSpecIds.FL), TyreSpecIds.FL.ToString(), e);
            XMLHelperFunctions.WriteToXML(nameof(TyreSpecIds.FR), TyreSpecIds.FR.ToString(), e);
            XMLHelperFunctions.WriteToXML(nameof(TyreSpecIds.RL), TyreSpecIds.RL.ToString(), e);
            XMLHelperFunctions.WriteToXML(nameof(TyreSpecIds.RR), TyreSpecIds.RR.ToString(), e);
        }
        /// <summary>
        /// Reads the child elements written by SaveToXML and ignores any unknown names. Values are
        /// assigned through the public setters. Loading therefore raises PropertyChanged and
        /// RequestChangeTyreIds, and FuelSaving becomes both the effective and the user-controlled
        /// value.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlElement i in element.ChildNodes)
            {
                switch (i.Name)
                {
                    case nameof(NumberOfLaps):
                        NumberOfLaps = int.Parse(i.InnerText);
                        break;
                    case nameof(Maximize):
                        Maximize = bool.Parse(i.InnerText);
                        break;
                    case nameof(ExtraLaps):
                        ExtraLaps = int.Parse(i.InnerText);
                        break;
                    case nameof(TimedFill):
                        TimedFill = bool.Parse(i.InnerText);
                        break;
                    case nameof(EngineMapId):
                        EngineMapId = Guid.Parse(i.InnerText);
                        break;
                    case nameof(GreenFuelConsumption):
                        GreenFuelConsumption = double.Parse(i.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case nameof(UseFullTank):
                        UseFullTank = bool.Parse(i.InnerText);
                        break;
                    case nameof(FuelSaving):
                        FuelSaving = double.Parse(i.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case nameof(TyresChanged):
                        var tyresChanged = new TyreChangeSetConstraint();
                        tyresChanged.LoadFromXML(i);
                        TyresChanged = tyresChanged;
                        break;
                    case nameof(TyresSpecNames):
                        TyresSpecNames = i.InnerText;
                        break;
                    case nameof(TyreSpecIds):
                        // A fresh set is created before filling, so wheels missing from the file
                        // stay as the default Guid.
                        TyreSpecIds = new TyreSet<Guid>();
                        foreach (XmlElement j in i.ChildNodes)
                        {
                            switch (j.Name)
                            {
                                case nameof(TyreSpecIds.FL):
                                    TyreSpecIds.FL = Guid.Parse(j.InnerText);
                                    break;
                                case nameof(TyreSpecIds.FR):
                                    TyreSpecIds.FR = Guid.Parse(j.InnerText);
                                    break;
                                case nameof(TyreSpecIds.RL):
                                    TyreSpecIds.RL = Guid.Parse(j.InnerText);
                                    break;
                                case nameof(TyreSpecIds.RR):
                                    TyreSpecIds.RR = Guid.Parse(j.InnerText);
                                    break;
                            }
                        }
                        break;
                    case nameof(EnforcePitTime):
                        EnforcePitTime = bool.Parse(i.InnerText);
                        break;
                    case nameof(EnforcedPitTime):
                        EnforcedPitTime = double.Parse(i.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case nameof(ShortFillTime):
                        ShortFillTime = double.Parse(i.InnerText, CultureInfo.InvariantCulture);
                        break;
                }
                // The reset runs once per child element. After a load with at least one child,
                // every tyre is marked not reused. With no children, TyresReused is left as it
                // was.
                TyresReused = new TyreSet<bool>(false, false, false, false);
            }
        }
    }

    /// <summary>
    /// Carries the tyre spec name before and after a change of TyresSpecNames to
    /// RequestChangeTyreIds handlers.
    /// </summary>
    public class TyreIdChangeEventArgs : EventArgs
    {
        public TyreIdChangeEventArgs(string oldSpec, string newSpec)
        {
            OldSpec = oldSpec;
            NewSpec = newSpec;
        }

        public string OldSpec { get; set; }
        public string NewSpec { get; set; }
    }

    [JsonObject]
    public class StrategyResult : IComparable<StrategyResult>
    {

        public StrategyResult()
        {
        }

        /// <summary>
        /// NumberOfLaps is the sum of the stints' laps. Time is the last stint's EndTime, or 0 with
        /// no stints. Laps starts empty.
        /// </summary>
        public StrategyResult(StrategyPlan plan, List<StrategyResultStint> stints, ResultType resulType)
        {
            Plan = plan;
            Stints = stints;
            UpdateLaps();
            Laps = new List<StrategyResultLap>();
            Time = Stints.Count > 0 ? Stints.Last().EndTime : 0;
            ResultType = resulType;
        }

        /// <summary>
        /// Prepends earlier stints and recounts NumberOfLaps. Time keeps its value.
        /// </summary>
        public void InsertStints(IEnumerable<StrategyResultStint> stints)
        {
            Stints.InsertRange(0, stints);
            UpdateLaps();
        }

        /// <summary>
        /// Recomputes the total from scratch. For example, stints of 30, 28 and 25 laps give 83.
        /// </summary>
        private void UpdateLaps()
        {
            NumberOfLaps = 0;
            foreach (var i in Stints)
            {
                NumberOfLaps += i.NumberOfLaps;
            }
        }

        public bool ReachEnd { get; set; } = true;

        /// <summary>
        /// Same as the first constructor, and also records whether a fuel lap was saved in the last
        /// stint and whether pushing was finished.
        /// </summary>
        public StrategyResult(StrategyPlan plan, List<StrategyResultStint> stints, ResultType resulType, 
            bool useLaps, bool aSavedInLastStint, bool finishedPushing)
        {
            Plan = plan;
            Stints = stints;
            UpdateLaps();
            Laps = new List<StrategyResultLap>();
            Time = Stints.Count > 0 ? Stints.Last().EndTime : 0;
            ResultType = resulType;
            SavedOneFuelLap = aSavedInLastStint;
            FinishedPushing = finishedPushing;
        }

        /// <summary>
        /// Takes the lap count and time as given instead of deriving them from the stints.
        /// ResultType keeps its default.
        /// </summary>
        public StrategyResult(StrategyPlan plan, List<StrategyResultStint> stints, 
            List<StrategyResultLap> laps, int numberOfLaps, double time)
        {
            Plan = plan;
            Stints = stints;
            Laps = laps;
            NumberOfLaps = numberOfLaps;
            Time = time;
        }

        public StrategyPlan Plan { get; set; }
        public List<StrategyResultStint> Stints { get; set; }
        public List<StrategyResultLap> Laps { get; set; }
        public int NumberOfLaps { get; set; }
        public double Time { get; set; }
        public ResultType ResultType { get; set; }
        public List<double> FuelForOneStopLess { get; set; }
        public bool SavedOneFuelLap { get; set; }
        public int StintsOnSC { get; set; }
        public bool FirstStintSC { get; set; }
        public bool FinishedPushing { get; set; }

        /// <summary>
        /// More laps rank first, and equal laps rank by lower time. For example, 120 laps ranks
        /// ahead of 119. With 120 laps each, 3600 s ranks ahead of 3610 s. Sorting a list therefore
        /// puts the best result at index 0.
        /// </summary>
        public int CompareTo(StrategyResult other)
        {
            if (NumberOfLaps == other.NumberOfLaps)
            {
                return Time.CompareTo(other.Time);
            }
            return -1 * NumberOfLaps.CompareTo(other.NumberOfLaps);
        }

        public override string ToString()
        {
            return $"{NumberOfTyresUsed()} tyres used; {NumberOfLaps} laps in {Time} with {Stints.Count} stints: " + string.Join("\r\n", Stints);
        }

        /// <summary>
        /// Counts distinct tyre ids across every stint. For example, stints using {A,B,C,D} and
        /// {A,B,E,F} give 6.
        /// </summary>
        public int NumberOfTyresUsed()
        {
            return Stints.SelectMany(x => x.TyreIds).Distinct().Count();
        }
    }

    /// <summary>
    /// Pairs a sequence of track status changes with the strategy results computed for it.
    /// </summary>
    public class IMSASCStrategyResult
    {
        public IMSASCStrategyResult()
        {
        }

        public IMSASCStrategyResult(List<TrackStatusChange> trackStatus, List<StrategyResult> results)
        {
            TrackStatus = trackStatus;
            Results = results;
        }

        public List<TrackStatusChange> TrackStatus { get; set; }
        public List<StrategyResult> Results { get; set; }
    }

    /// <summary>
    /// One simulated lap. The Json-ignored window flags and strings are display state that is not
    /// serialized. InSCWindow starts true, while the other flags start false.
    /// </summary>
    public class StrategyResultLap
    {
        [JsonIgnore]
        public string FuelWindowString { get; set; } = "";
        [JsonIgnore]
        [DisplayName("SC")]
        public bool InSCWindow { get; set; } = true;
        [JsonIgnore]
        public string FcyWindowString { get; set; } = "";

        public StrategyResultLap()
        {
        }

        /// <summary>
        /// Derives lap Time from the two timestamps. For example, start 160 and end 250 give 90.
        /// Source keeps its default.
        /// </summary>
        public StrategyResultLap(LapType type, int number, int stintLapNumber, double startTime, double endTime, double expectedTime, double fuelRemaining)
        {
            LapType = type;
            Number = number;
            StintLapNumber = stintLapNumber;
            StartTime = startTime;
            EndTime = endTime;
            Time = endTime - startTime;
            ExpectedTime = expectedTime;
            FuelRemaining = fuelRemaining;
        }

        /// <summary>
        /// Works the other way around: StartTime is endTime minus the lap time, so end 250 and lap
        /// 90 give a start of 160. ExpectedTime stays 0.
        /// </summary>
        public StrategyResultLap(LapType type, int number, int stintLapNumber, double endTime, double LapTime, double fuelRemaining, LapSource aLapSource)
        {
            LapType = type;
            Number = number;
            StintLapNumber = stintLapNumber;
            EndTime = endTime;
            Time = LapTime;
            StartTime = endTime - LapTime;
            FuelRemaining = fuelRemaining;
            Source = aLapSource;
        }

        [Browsable(false)]
        public CarState CarState { get; set; }
        [DisplayName("Number")]
        public int Number { get; set; }
        [DisplayName("Type")]
        public LapType LapType { get; set; }
        [JsonIgnore]
        [DisplayName("Fuel")]
        public bool InFuelWindow { get; set; }
        [JsonIgnore]
        [DisplayName("FCY")]
        public bool InFCYWindow { get; set; }
        [JsonIgnore]
        public bool InFuelFCYWindow { get; set; }
        [DisplayName("Stint Lap Number")]
        public int StintLapNumber { get; set; }
        [Browsable(false)]
        public double StartTime { get; set; }
        [DisplayName("End time")]
        public double EndTime { get; set; }
        [DisplayName("Lap time")]
        public double Time { get; set; }
        [Browsable(false)]
        public double ExpectedTime { get; set; }
        [DisplayName("Fuel Remaining")]
        public double FuelRemaining { get; set; }
        [Browsable(false)]
        public LapSource Source { get; set; }
        [Browsable(false)]
        public bool FuelWindowChangeTyres { get; set; }

        public override string ToString()
        {
            return $"  # {Number}: {StartTime:0.###} to {EndTime:0.###} ({Time:0.###} s) {LapType}";
        }
    }
}
