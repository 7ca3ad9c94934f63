/*
 * Holds one string name per wheel position (FL, FR, RL, RR) and saves or loads them as XML.
 * SaveToXML writes each position through a helper keyed by its position name, and LoadFromXML
 * reads back child elements with those names. The eight-argument constructor marks reused tyres in
 * the stored name itself, so the marking is saved and loaded with it.
 */
using System.Xml;

using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation.Collections;

namespace BrivoVik.StrategySimulation.Parameters;

public class TyreSpecSetName : TyreSet<string>, ISaveableToXML
{
    public TyreSpecSetName()
    {
            FL = "";
            FR = "";
            RL = "";
            RR = "";
    }

    public TyreSpecSetName(string fl, string fr, string rl, string rr, bool flreused, bool frreused, bool rlreused, bool rrreused)
    {
            // A reused tyre's name is wrapped in square brackets. For example, fl "Soft" with
            // flreused true gives FL "[Soft]", and with false it stays "Soft".
            FL = !flreused ? fl : "[" + fl + "]";
            FR = !frreused ? fr : "[" + fr + "]";
            RL = !rlreused ? rl : "[" + rl + "]";
            RR = !rrreused ? rr : "[" + rr + "]";
    }
    
    public TyreSpecSetName(string fl, string fr, string rl, string rr)
    {
        FL = fl;
        FR = fr;
        RL = rl;
        RR = rr;
    }

    public void SaveToXML(XmlElement element)
    {
        XMLHelperFunctions.WriteToXML("FL", FL, element);
        XMLHelperFunctions.WriteToXML("FR", FR, element);
        XMLHelperFunctions.WriteToXML("RL", RL, element);
        XMLHelperFunctions.WriteToXML("RR", RR, element);
    }

    public void LoadFromXML(XmlElement element)
    {
        foreach (XmlElement e in element.ChildNodes)
        {
            // Children with other names are skipped. A position with no matching child keeps its
            // current value, such as the empty string set by the parameterless constructor.
            switch (e.Name)
            {
                case "FL":
                    FL = e.InnerText;
                    break;
                case "FR":
                    FR = e.InnerText;
                    break;
                case "RL":
                    RL = e.InnerText;
                    break;
                case "RR":
                    RR = e.InnerText;
                    break;
            }
        }
    }
}
