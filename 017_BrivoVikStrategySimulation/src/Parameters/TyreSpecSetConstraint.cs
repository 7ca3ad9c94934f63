/*
 * Models a tyre-set constraint as four corner items, FL, FR, RL and RR, held by the TyreSet base,
 * plus an AnyReused flag that is true when at least one corner is marked reused. The four-item and
 * array constructors and LoadFromXML derive the flag from the corners. The JSON constructor takes
 * the flag as given. SaveToXML and LoadFromXML round-trip each corner's id and reused flag through
 * child elements named after the corner.
 */
using System;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation.Collections;
using Newtonsoft.Json;

namespace BrivoVik.StrategySimulation.Parameters
{
    [JsonObject]
    public partial class TyreSpecSetConstraint : TyreSet<TyreSpecSetConstraintItem>, IEquatable<TyreSpecSetConstraint>, ISaveableToXML
    {
        /// <summary>
        /// Every item must be non-null, or reading IsReused throws.
        /// </summary>
        public TyreSpecSetConstraint(TyreSpecSetConstraintItem fl, TyreSpecSetConstraintItem fr, TyreSpecSetConstraintItem rl, TyreSpecSetConstraintItem rr) : base(fl, fr, rl, rr)
        {
            AnyReused = fl.IsReused || fr.IsReused || rl.IsReused || rr.IsReused;
        }
        /// <summary>
        /// Json.NET calls this constructor, so a stored anyReused value is kept even if it
        /// disagrees with the corners.
        /// </summary>
        [JsonConstructor]
        public TyreSpecSetConstraint(TyreSpecSetConstraintItem fl, TyreSpecSetConstraintItem fr, TyreSpecSetConstraintItem rl, TyreSpecSetConstraintItem rr, bool anyReused)
        {
            FL = fl;
            FR = fr;
            RL = rl;
            RR = rr;
            AnyReused = anyReused;
        }
        public TyreSpecSetConstraint()
        { }
        /// <summary>
        /// Elements are taken in FL, FR, RL, RR order; an array shorter than four throws and extra
        /// elements are ignored.
        /// </summary>
        public TyreSpecSetConstraint(TyreSpecSetConstraintItem[] specs) : this(specs[0],specs[1], specs[2], specs[3])
        { }
        /// <summary>
        /// The set is rebuilt through the array constructor, so AnyReused is recomputed from the
        /// cloned corners.
        /// </summary>
        public TyreSpecSetConstraint TyreSpecSetClone()
        { return new TyreSpecSetConstraint(Clone()); }

        public bool AnyReused { get; set; }

        public bool Equals(TyreSpecSetConstraint other)
        {
            if (other is null)
                return false;
            // The item class defines no equality, so == compares corners by reference; AnyReused
            // is not compared.
            return FL == other.FL && FR == other.FR && RL == other.RL && RR == other.RR;
        }

        public void SaveToXML(System.Xml.XmlElement element)
        {
            System.Xml.XmlElement flE = element.OwnerDocument.CreateElement("FL");
            // The Id is written culture-invariantly and the flag as "True" or "False", which
            // bool.Parse reads back.
            flE.InnerText = FL.Id.ToStringInvariant();
            flE.SetAttribute("Reused", FL.IsReused.ToString());
            element.AppendChild(flE);

            System.Xml.XmlElement frE = element.OwnerDocument.CreateElement("FR");
            frE.InnerText = FR.Id.ToStringInvariant();
            frE.SetAttribute("Reused", FR.IsReused.ToString());
            element.AppendChild(frE);

            System.Xml.XmlElement rlE = element.OwnerDocument.CreateElement("RL");
            rlE.InnerText = RL.Id.ToStringInvariant();
            rlE.SetAttribute("Reused", RL.IsReused.ToString());
            element.AppendChild(rlE);

            System.Xml.XmlElement rrE = element.OwnerDocument.CreateElement("RR");
            rrE.InnerText = RR.Id.ToStringInvariant();
            rrE.SetAttribute("Reused", RR.IsReused.ToString());
            element.AppendChild(rrE);
        }

        /// <summary>
        /// Reads back what SaveToXML writes; the names are not stored, so they stay null.
        /// </summary>
        public void LoadFromXML(System.Xml.XmlElement element)
        {
            // Every child node is cast to an element. Each one, whatever its name, must carry a
            // parseable Reused attribute and a Guid as text. Corners without an element keep their
            // previous values.
            foreach (System.Xml.XmlElement e in element.ChildNodes)
            {
                var item = new TyreSpecSetConstraintItem(bool.Parse(e.GetAttribute("Reused")), Guid.Parse(e.InnerText), null);
                switch (e.Name)
                {
                    case "FL": FL = item; break;
                    case "FR": FR = item; break;
                    case "RL": RL = item; break;
                    case "RR": RR = item; break;
                }
            }
            AnyReused = FL.IsReused || FR.IsReused || RL.IsReused || RR.IsReused;
        }

        public static bool operator ==(TyreSpecSetConstraint lhs, TyreSpecSetConstraint rhs)
        {
            // Two nulls are equal; a null and a non-null set are not.
            if (lhs is null)
                return rhs is null;
            return lhs.Equals(rhs);
        }
        public static bool operator !=(TyreSpecSetConstraint lhs, TyreSpecSetConstraint rhs)
        {
            return !(lhs == rhs);
        }
    }
}
