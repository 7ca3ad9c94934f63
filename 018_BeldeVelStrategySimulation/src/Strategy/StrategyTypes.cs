/*
 * Small strategy data types: time-stamped track status changes with one subclass per status, a
 * pairing of a result stint with traffic states, and TyreChangeSetConstraint. That last type is a
 * four-wheel change pattern with presets, value equality and XML round-tripping. It inherits its
 * storage and FL, FR, RL and RR from TyreSet<bool>.
 */
using System.Collections.Generic;
using System.Xml;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.State;
using BeldeVel.Core.NETStandard.Helpers;
using System.Globalization;
using System;

namespace BeldeVel.StrategySimulation.Strategy
{
    /// <summary>
    /// A track status that takes effect at Time. Each nested subclass fixes Status so callers pass
    /// only the time: new TrackStatusChange.SafetyCar(1200) gives Time 1200 and Status SafetyCar.
    /// </summary>
    public class TrackStatusChange
    {
        public class Green : TrackStatusChange
        {
            public Green(double time) : base(time, TrackStatus.Green)
            {
            }
        }

        public class FullCourseYellow : TrackStatusChange
        {
            public FullCourseYellow(double time) : base(time, TrackStatus.FullCourseYellow)
            {
            }
        }

        public class SafetyCar : TrackStatusChange
        {
            public SafetyCar(double time) : base(time, TrackStatus.SafetyCar)
            {
            }
        }

        public class VirtualSafetyCar : TrackStatusChange
        {
            public VirtualSafetyCar(double time) : base(time, TrackStatus.VirtualSafetyCar)
            {
            }
        }

        public class PrepareForFCY : TrackStatusChange
        {
            public PrepareForFCY(double time) : base(time, TrackStatus.PrepareForFCY)
            {
            }
        }

        public TrackStatusChange(double time, TrackStatus status)
        {
            Time = time;
            Status = status;
        }

        /// <summary>
        /// Leaves Time at 0 and Status at the enum default; both can be set afterwards through the
        /// setters.
        /// </summary>
        public TrackStatusChange() { }

        public double Time { get; set; }
        public TrackStatus Status { get; set; }
    }

    class TrafficResult
    {
    }

    /// <summary>
    /// Pairs a result stint with traffic states keyed by string; both are public fields holding the
    /// passed references, not copies.
    /// </summary>
    public class TrafficResultStint
    {
        public StrategyResultStint Result;
        public Dictionary<string, ITrafficState> TrafficState;

        public TrafficResultStint(StrategyResultStint stint, Dictionary<string, ITrafficState> trafficState)
        {
            Result = stint;
            TrafficState = trafficState;
        }
    }

    /// <summary>
    /// Helper class to compare Tyrechanges
    /// </summary>
    public class TyreChangeSetConstraint : Collections.TyreSet<bool>, ISaveableToXML, IEquatable<TyreChangeSetConstraint>
    {
        public TyreChangeSetConstraint() : base()
        { }

        public TyreChangeSetConstraint(bool fl, bool fr, bool rl, bool rr) : base(fl, fr, rl, rr)
        { }

        /// <summary>
        /// Maps array indices 0 to 3 to FL, FR, RL and RR; the array needs at least four entries,
        /// and any entries beyond those are ignored.
        /// </summary>
        public TyreChangeSetConstraint(bool[] changes) : base(changes[0], changes[1], changes[2], changes[3])
        { }

        /// <summary>
        /// Each preset builds a new instance on every read, so changing a returned set never alters
        /// later reads. Lefts marks FL and RL, and Rights marks FR and RR.
        /// </summary>
        public static TyreChangeSetConstraint All { get { return new TyreChangeSetConstraint(true, true, true, true); } }
        public static TyreChangeSetConstraint Lefts { get { return new TyreChangeSetConstraint(true, false, true, false); } }
        public static TyreChangeSetConstraint Rights { get { return new TyreChangeSetConstraint(false, true, false, true); } }
        public static TyreChangeSetConstraint Fronts { get { return new TyreChangeSetConstraint(true, true, false, false); } }
        public static TyreChangeSetConstraint Rears { get { return new TyreChangeSetConstraint(false, false, true, true); } }
        public static TyreChangeSetConstraint None { get { return new TyreChangeSetConstraint(false, false, false, false); } }

        public TyreChangeSetConstraint TyreChangeSetClone()
        {
            return new TyreChangeSetConstraint(this.Clone());
        }

        /// <summary>
        /// Value equality on the four flags; a null other is never equal.
        /// </summary>
        public bool Equals(TyreChangeSetConstraint other)
        {
            if (other is null)
            {
                return false;
            }

            return this.FL == other.FL && this.FR == other.FR && this.RL == other.RL && this.RR == other.RR;
        }

        /// <summary>
        /// Reads child elements named FL, FR, RL and RR with bool.Parse, so "True" or "false" work
        /// and any other text throws FormatException. Other names are skipped, and wheels with no
        /// element keep their current value. Every child node must be an element, because the loop
        /// casts each one to XmlElement.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlElement subNode in element.ChildNodes)
            {
                switch (subNode.Name)
                {
                    case "FL":
                        FL = bool.Parse(subNode.InnerText);
                        break;
                    case "FR":
                        FR = bool.Parse(subNode.InnerText);
                        break;
                    case "RL":
                        RL = bool.Parse(subNode.InnerText);
                        break;
                    case "RR":
                        RR = bool.Parse(subNode.InnerText);
                        break;

                }
            }
        }

        /// <summary>
        /// Writes the four flags as True or False, using invariant culture, under the same names
        /// LoadFromXML reads.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("FL", FL.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FR", FR.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("RL", RL.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("RR", RR.ToString(CultureInfo.InvariantCulture), element);
        }

        /// <summary>
        /// Two nulls are equal, and null never equals a set; otherwise the flags are compared
        /// through Equals.
        /// </summary>
        public static bool operator ==(TyreChangeSetConstraint lhs, TyreChangeSetConstraint rhs)
        {
            if (lhs is null)
            {
                return rhs is null;
            }

            return lhs.Equals(rhs);
        }

        // Just negates ==
        public static bool operator !=(TyreChangeSetConstraint lhs, TyreChangeSetConstraint rhs) => !(lhs == rhs);

        /// <summary>
        /// One character per wheel in FL, FR, RL, RR order, X when changed and - otherwise, so
        /// Fronts prints XX--.
        /// </summary>
        public override string ToString()
        {
            return $"{(FL ? 'X' : '-')}{(FR ? 'X' : '-')}{(RL ? 'X' : '-')}{(RR ? 'X' : '-')}";
        }
    }
}
